' Implements a family of owner-drawn WinForms buttons. The button control keeps a three-value
' state (normal, hover, pressed) that is updated by mouse and keyboard handlers. Completed presses
' are routed through click_selector to a left click, a right click or an inner-button click.
' Painting goes through a lazily built button_render, which precomputes face and content
' rectangles for each state. Cached bitmaps (the resampled image, the triangle marker and the
' inner-button image) are dropped when size, colors, enabled state or options change, and
' GetPreferredSize mirrors the paint layout so that AutoSize matches what OnPaint draws. The
' subclasses reuse this pipeline: icon_text bounds images to a square box, check_text swaps in
' check pictures, sub_menu_holder_button opens popup_window menus, and menu_text, menu_image,
' radio_button and check_box preset options.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports core.extensions._color
Imports core.extensions._gfx
Imports core.extensions._size


Namespace controls
''' <summary>
''' Click notification comes only from on_left_click and on_right_click. The option fields that
''' subclasses set (option_image_resize, option_focus_is_hover, default_pressed) switch layout and
''' paint behavior, body holds the renderer, and current_state selects which face is painted.
''' </summary>
Public Class button
    Inherits toolbar_entry_control
    Implements IButtonControl

    ''' <summary>
    ''' Set from ShowFocusCues when the message handled in WndProc arrives. OnPaint draws the dotted
    ''' focus rectangle, or a hover face under option_focus_is_hover, only while this flag is set
    ''' and the control is focused.
    ''' </summary>
    Private Protected show_focus_rect As Boolean = False

    <DebuggerStepThrough>
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Message 7 is handled here only when WParam names another window under the same top-level
        ' parent as this control. In that case the focus-cue setting is recorded, the control
        ' repaints and the result is 1, without calling the base handler. Every other message goes
        ' to the base WndProc.
        If m.Msg = 7 AndAlso m.WParam <> IntPtr.Zero AndAlso globals.get_top_parent(m.WParam) = globals.get_top_parent(m.HWnd) Then
            show_focus_rect = Me.ShowFocusCues
            Refresh()
            m.Result = New IntPtr(1)
            Exit Sub
        End If
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Creates a new instance of the runtime type and copies every writable public property
    ''' declared on button or a subclass of it. Properties declared only on base types are not
    ''' copied, so they keep the new instance's defaults.
    ''' </summary>
    Public Overridable Function clone() As Object
        Dim t As Type = Me.GetType
        ' The type must be a concrete class with a public parameterless constructor; otherwise the
        ' method throws instead of returning a copy.
        If t.IsClass AndAlso Not t.IsAbstract AndAlso t.GetConstructor(New Type() {}) IsNot Nothing Then
            Dim copy As button = DirectCast(Activator.CreateInstance(t), button)
            For Each prop In t.GetProperties
                If prop.CanWrite Then
                    If prop.DeclaringType Is GetType(button) OrElse prop.DeclaringType.IsSubclassOf(GetType(button)) Then
                        ' The getter's value is assigned as is. For image, whose getter returns
                        ' the stored field, the copy therefore shares the same Image object with
                        ' the original.
                        prop.SetValue(copy, prop.GetValue(Me, Nothing), Nothing)
                    End If
                End If
            Next
            Return copy
        Else
            Throw New Exception("Не могу создать такой же объект")
        End If
    End Function

    ''' <summary>
    ''' Chooses between two dotted pens by background brightness: above 0.5 selects light_pen,
    ''' otherwise dark_pen. Both are Static locals in a Shared method, so each is built once for all
    ''' buttons, and its width is 2 times the dpi_scale of that first call (0 means
    ''' scale_to_system_dpi). Callers must not dispose the returned pen.
    ''' </summary>
    Friend Shared Function get_focus_pen(brighness As Single, Optional dpi_scale As Single = 0.0F) As Pen
        If dpi_scale = 0.0F Then dpi_scale = scale_to_system_dpi
        If brighness > 0.5 Then
            Static light_pen As New Pen(Color.FromArgb(-2142203712), 2.0F * dpi_scale) With {.DashStyle = DashStyle.Dot}
            Return light_pen
        Else
            Static dark_pen As New Pen(Color.FromArgb(-1396647681), 2.0F * dpi_scale) With {.DashStyle = DashStyle.Dot}
            Return dark_pen
        End If
    End Function

#Region "body access and cache"

    ''' <summary>
    ''' Cached renderer for the current geometry and colors. It is set to Nothing on size, back
    ''' color, parent, visibility and color_scale changes, and check_body rebuilds it on the next
    ''' paint.
    ''' </summary>
    Private body As button_render
    Private Sub reset_body()
        body = Nothing
    End Sub
    ''' <summary>
    ''' Returns False for an empty Size, so that OnPaint falls back to base painting. Otherwise it
    ''' builds the renderer when missing, from DisplayRectangle, BackColor, the resolved parent
    ''' color, content padding, puff and color_scale. Changes to those inputs reach the renderer
    ''' only after reset_body has cleared it.
    ''' </summary>
    Private Function check_body() As Boolean
        If Size <> Drawing.Size.Empty Then
            If body Is Nothing Then body = New button_render(DisplayRectangle, BackColor, find_parent_back_color, content_p, CInt(_puff), _color_scale)
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Empty by default. find_parent_back_color honors it only when its alpha is above 128, so a
    ''' transparent or half-transparent override falls back to the parent chain.
    ''' </summary>
    Private redefine_back_color As Color = Color.Empty
    <Category("Custom")>
    <Browsable(True)>
    <DefaultValue(GetType(Color), "")>
    <Description("Если мы хотим переопределить цвет, который будет отображаться якобы сзади кнопки")>
    Public Overridable Property redefine_parent_back_color As Color
        Get
            Return redefine_back_color
        End Get
        Set(value As Color)
            If redefine_back_color = value Then Exit Property
            redefine_back_color = value
            Refresh()
        End Set
    End Property
    ''' <summary>
    ''' Resolves the color painted behind the face, in priority order. An override with enough alpha
    ''' wins. With no parent, the button's own BackColor is used. A parent with alpha of at least
    ''' 128, or any parent in the designer, is used directly. Otherwise the chain is walked upward
    ''' to the first ancestor that either lacks SupportsTransparentBackColor or whose BackColor is
    ''' not Transparent.
    ''' </summary>
    Private Function find_parent_back_color() As Color
        If redefine_back_color.A > 128 Then Return redefine_back_color
        If Parent Is Nothing Then Return BackColor

        Dim backc As Color = Parent.BackColor
        If backc.A < 128 AndAlso Not DesignMode Then
            Dim cur_parent = Parent
            ' GetStyle is protected on Control, so it is fetched by reflection in order to query
            ' the styles of other controls.
            Dim mi = GetType(Control).GetMethod("GetStyle", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Do
                ' If every ancestor supports transparency and is exactly Transparent, the loop
                ' runs out at the top with backc still holding the immediate parent's color.
                If Not mi.Invoke(cur_parent, {ControlStyles.SupportsTransparentBackColor}) OrElse cur_parent.BackColor <> Color.Transparent Then
                    backc = cur_parent.BackColor
                    Exit Do
                End If
                cur_parent = cur_parent.Parent
            Loop While cur_parent IsNot Nothing
        End If

        Return Color.FromArgb(-16777216 Or backc.ToArgb)
    End Function


#Region "events"
    ''' <summary>
    ''' Shared color of the inner outline drawn on a checked (default_pressed) button while puff is
    ''' positive.
    ''' </summary>
    Friend Shared button_checked_edge_color As Color = Color.FromArgb(536870912)

    Public Event right_click As EventHandler
    Public Event additional_inner_button_click As EventHandler
    Public Event additional_inner_button_mouse_enter As EventHandler
    Public Event additional_inner_button_mouse_leave As EventHandler
    ''' <summary>
    ''' Left empty so that the base control's click path raises nothing. Click is raised only from
    ''' on_left_click, after click_selector has classified the press.
    ''' </summary>
    Protected Overrides Sub OnClick(e As EventArgs)
    End Sub
    ''' <summary>
    ''' Routing order: a press located inside the last painted inner-button rectangle raises
    ''' additional_inner_button_click, whichever button was used. Otherwise Right goes to
    ''' on_right_click, and anything else goes to on_left_click, including Middle from the keyboard
    ''' mapping.
    ''' </summary>
    Private Sub click_selector(args As button_click_event_arguments)
        If additional_inner_button AndAlso last_additional_place_rect.Contains(args.location) Then
            RaiseEvent additional_inner_button_click(Me, args)
        ElseIf args.button = Windows.Forms.MouseButtons.Right Then
            on_right_click(args)
        Else
            on_left_click(args)
        End If
    End Sub
    Protected Overridable Sub on_left_click(e As EventArgs)
        Dim owner_form = FindForm()
        ' The owning form's DialogResult is set before the Click handlers run. DialogResult.None
        ' leaves the form untouched.
        If owner_form IsNot Nothing AndAlso _dialog_result <> DialogResult.None Then owner_form.DialogResult = _dialog_result
        MyBase.OnClick(e)
        ' A Click handler may hide the button while it still holds mouse capture, so capture is
        ' released when the button is no longer visible.
        If Not Visible Then Capture = False
    End Sub
    Protected Overridable Sub on_right_click(e As EventArgs)
        RaiseEvent right_click(Me, e)
    End Sub
#End Region


#End Region

#Region "Properties"
#Region "triangle"
    <Category("Custom")>
    <Browsable(True)>
    <[ReadOnly](False)>
    <Bindable(False)>
    <DesignOnly(False)>
    <DefaultValue(triangle_direction.hidden)>
    <Description("Отображает дополнительно маленький триугольник справа от содержания")>
    Public Property triangle_shape() As triangle_direction = triangle_direction.hidden

#End Region

#Region "content"
    ''' <summary>
    ''' Backing fields for content_align, content_padding and puff. Nested preset classes below
    ''' write content_p and content_a directly, which skips the setters' resize and repaint work.
    ''' </summary>
    Private content_a As ContentAlignment = ContentAlignment.MiddleCenter
    Private content_p As Padding = CType(default_content_padding, Padding)
    ''' <summary>
    ''' Kept as Single so that ScaleControl can multiply it by DPI factors, and read back through
    ''' CInt. For example, 1 scaled by 1.5 is stored as 1.5 and used as 2.
    ''' </summary>
    Private _puff As Single = 1

    <Category("Custom")>
    <Browsable(True)>
    <Description("Картинка которая типа на кнопочке будет")>
    <DefaultValue(GetType(Object), Nothing)>
    Public Overridable Property image() As Image
        Get
            Return _image
        End Get
        Set(value As Image)
            _image = value
            buff_image = Nothing

            If _auto_size AndAlso Not auto_size() OrElse Visible Then
                Refresh()
            End If
        End Set
    End Property


    <Category("Custom")>
    <Browsable(True)>
    <Description("Пэддинг внутри кнопки, вокруг содержания")>
    Public Property content_padding As Padding
        Get
            Return content_p
        End Get
        Set(value As Padding)
            content_p = value
            If _auto_size Then
                If Not auto_size() Then OnSizeChanged(New EventArgs)
            Else
                OnSizeChanged(New EventArgs)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Designer serialization hook: the padding is written only when it differs from the default of
    ''' 2 on every side.
    ''' </summary>
    Public Function ShouldSerializecontent_padding() As Boolean
        Return content_p <> CType(default_content_padding, Padding)
    End Function
    <Category("Custom")>
    <Browsable(True)>
    <[ReadOnly](False)>
    <Description("Куда прижмётся текст с картинкой")>
    <DefaultValue(ContentAlignment.MiddleCenter)>
    Public Property content_align() As ContentAlignment
        Get
            Return content_a
        End Get
        Set(value As ContentAlignment)
            ' Repaints only when the control is visible and the alignment really changes;
            ' otherwise the value is stored silently.
            If Visible AndAlso value <> content_a Then
                content_a = value
                Refresh()
            Else
                content_a = value
            End If
        End Set
    End Property
#End Region


#Region "additional inner button"
    ''' <summary>
    ''' Enables a secondary clickable strip inside the content rectangle. It is painted only when
    ''' additional_inner_button_image is set, and presses inside its last painted rectangle raise
    ''' additional_inner_button_click instead of Click.
    ''' </summary>
    <Category("additional_inner_button")>
    <Browsable(True)>
    <[ReadOnly](False)>
    <Bindable(False)>
    <DesignOnly(False)>
    <DefaultValue(False)>
    <Description("Включает дополнительное отображение картинки кнопки в кнопке")>
    Public Property additional_inner_button() As Boolean = False
    <Category("additional_inner_button")>
    <Browsable(True)>
    <[ReadOnly](False)>
    <Bindable(False)>
    <DesignOnly(False)>
    <DefaultValue(False)>
    <Description("Не скрывается если на кнопку не наведена мышь")>
    Public Property additional_inner_button_show_always() As Boolean = False
    <Category("additional_inner_button")>
    <Browsable(True)>
    <[ReadOnly](False)>
    <Bindable(False)>
    <DefaultValue(GetType(Object), Nothing)>
    <DesignOnly(False)>
    <Description("Картинка для дополнительного отображения кнопки в кнопке")>
    Public Property additional_inner_button_image() As Image = Nothing
    ''' <summary>
    ''' Passed to the tinting cache through CByte, so the value must stay within 0 to 255, or
    ''' painting throws OverflowException. The active value is used while the pointer is inside the
    ''' strip; the inactive value is used otherwise.
    ''' </summary>
    <Category("additional_inner_button")>
    <Browsable(True)>
    <[ReadOnly](False)>
    <Bindable(False)>
    <DesignOnly(False)>
    <DefaultValue(64S)>
    <Description("Байт - Яркость в активном стостоянии")>
    Public Property additional_inner_button_active_tint() As Short = 64
    <Category("additional_inner_button")>
    <Browsable(True)>
    <[ReadOnly](False)>
    <Bindable(False)>
    <DesignOnly(False)>
    <DefaultValue(217S)>
    <Description("Байт - Яркость не в активном стостоянии")>
    Public Property additional_inner_button_inactive_tint() As Short = 217
    <Category("additional_inner_button")>
    <Browsable(True)>
    <[ReadOnly](False)>
    <Bindable(False)>
    <DefaultValue(TabAlignment.Right)>
    <Description("Позиция дополнительного отображения кнопки в кнопке")>
    Public Property additional_inner_button_position() As TabAlignment = Windows.Forms.TabAlignment.Right
    ''' <summary>
    ''' Measured along the axis the position implies. For Left or Right it is the strip width, and
    ''' the height follows the content rectangle; for Top or Bottom it is the height, and the width
    ''' follows.
    ''' </summary>
    <Category("additional_inner_button")>
    <Browsable(True)>
    <[ReadOnly](False)>
    <Bindable(False)>
    <DefaultValue(24)>
    <Description("Размер дополнительного отображения кнопки в кнопке, ширина или высота, в зависимости от additional_inner_position")>
    Public Property additional_inner_button_size() As Integer = 24
    <Category("additional_inner_button")>
    <Browsable(True)>
    <[ReadOnly](False)>
    <Bindable(False)>
    <DefaultValue(GetType(Object), Nothing)>
    <Description("Курсор в который будет превращатся мышка при наведении")>
    Public Property additional_inner_button_cursor() As Cursor = Nothing


    ''' <summary>
    ''' True while the pointer is inside last_additional_place_rect. MouseMove and MouseLeave keep
    ''' it in step and raise the inner enter and leave events on each change.
    ''' </summary>
    Private additional_inner_button_hover As Boolean = False
#End Region

#Region "settings"
    <Category("Custom")>
    <Browsable(False)>
    <[ReadOnly](True)>
    <Bindable(False)>
    <DesignOnly(True)>
    <DefaultValue(False)>
    <Description("Обычный паддинг нам не нужен")>
    Shadows Property Padding As Padding = Padding.Empty

    <Category("Custom")>
    <Browsable(True)>
    <[ReadOnly](False)>
    <Bindable(False)>
    <DesignOnly(False)>
    <DefaultValue(False)>
    <Description("Кнопка нажимается правой клавишей мышки, и соответственно событие right_click")>
    Public Property mouse_right_click() As Boolean = False

    Private _tool_tip_text As String = Nothing
    <Category("Custom")>
    <Browsable(True)>
    <Description("Всплывающая подсказка")>
    <DefaultValue(CStr(Nothing))>
    Public Property tool_tip_text As String
        Get
            Return _tool_tip_text
        End Get
        Set(value As String)
            ' The shared tool_tip instance is captured once per button, and the text is registered
            ' against this control on every set.
            Static tt = tool_tip.instance
            tt.SetToolTip(Me, value)
            _tool_tip_text = value
        End Set
    End Property

    <Category("Custom")>
    <Browsable(True)>
    <[ReadOnly](False)>
    <Bindable(False)>
    <DesignOnly(False)>
    <DefaultValue(1)>
    <Description("Насколько кнопочка типа вылазит, ну и типа смещение для ховера и нажатия, не надо умножать на DPI")>
    Public Property puff As Integer
        Get
            Return CInt(_puff)
        End Get
        Set(value As Integer)
            ' The early exit happens only when a renderer exists and already has this puff.
            ' Otherwise the value is stored, and OnSizeChanged clears the renderer unless an
            ' AutoSize resize has already done so.
            If body IsNot Nothing AndAlso body.puff = value Then Exit Property
            _puff = value
            If Not _auto_size OrElse Not auto_size() Then
                OnSizeChanged(New EventArgs)
            End If
        End Set
    End Property

    Private _color_scale As Single = 1
    <Category("Custom")>
    <Browsable(True)>
    <[ReadOnly](False)>
    <Bindable(False)>
    <DesignOnly(False)>
    <DefaultValue(1.0F)>
    <Description("Насколько ярче становится кнопка при наведении на неё курсора и прочее")>
    Public Property color_scale() As Single
        Get
            Return _color_scale
        End Get
        Set(value As Single)
            ' The renderer bakes color_scale into its brushes, so a change discards it, and the
            ' next paint rebuilds it.
            If Not body Is Nothing AndAlso body.scale_color = value Then Exit Property
            _color_scale = value
            reset_body()
            If Visible Then Refresh()
        End Set
    End Property

    Private _progress As Single = 0
    <Category("Custom")>
    <Browsable(True)>
    <[ReadOnly](False)>
    <Bindable(False)>
    <DesignOnly(False)>
    <DefaultValue(0.0F)>
    <Description("Мини прогресс барчик на кноупоньке")>
    Public Property progress As Single
        Get
            Return _progress
        End Get
        Set(value As Single)
            ' Used as a fraction of the face width: 0.5 on a 98-pixel face fills 49 pixels, and 0
            ' or less draws nothing.
            If value = _progress Then Exit Property
            _progress = value
            Refresh()
        End Set
    End Property


    ''' <summary>
    ''' Changed only by the mouse and keyboard handlers. OnPaint reads it to pick the face, and its
    ''' values also index the renderer's per-state arrays.
    ''' </summary>
    Private Protected current_state As button_state = button_state.normal
    Public ReadOnly Property state() As button_state
        Get
            Return current_state
        End Get
    End Property
#End Region
#End Region


    ''' <summary>
    ''' Selectable lets the button take focus for keyboard clicks. User painting with double
    ''' buffering, plus ResizeRedraw, makes every resize repaint fully through OnPaint.
    ''' </summary>
    Public Sub New()
        SetStyle(ControlStyles.Selectable, True)
        SetStyle(ControlStyles.ContainerControl, False)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        ResizeRedraw = True
    End Sub

#Region "render"
    ''' <summary>
    ''' Shared off-screen Graphics that GetPreferredSize uses to measure text without a window
    ''' handle. Its hint is set to ClearTypeGridFit, the same hint OnPaint sets before measuring, so
    ''' measured and painted sizes agree.
    ''' </summary>
    Public Shared ReadOnly measurement_graphics As Graphics = create_measurement_graphics()
    Shared Sub New()
        measurement_graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
    End Sub

    ''' <summary>
    ''' Boxed default padding of 2 on every side, converted back with CType wherever it is compared
    ''' or assigned.
    ''' </summary>
    Private Shared default_content_padding As Object = New Padding(2)
    ''' <summary>
    ''' Computes the size used by AutoSize by mirroring OnPaint's layout. Example with text only:
    ''' padding 2 and puff 1 give 3 pixels per side, so pp is 6x6. A triangle then adds 7 times
    ''' 1.33333, which rounds the width to 15. Text measuring 40x15 becomes 41x15, and the result is
    ''' 56x21 before the dock and MinimumSize adjustments.
    ''' </summary>
    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        Dim proposedSize2 = proposedSize
        ' A proposal of 1 or less in either dimension means unconstrained, so measuring uses
        ' Integer.MaxValue. auto_size passes Size.Empty and therefore always gets the
        ' unconstrained size.
        If proposedSize2.Width <= 1 Then proposedSize2.Width = Integer.MaxValue
        If proposedSize2.Height <= 1 Then proposedSize2.Height = Integer.MaxValue

        If Me.MaximumSize.Width > 0 Then
            If proposedSize2.Width > MaximumSize.Width Then
                proposedSize2.Width = MaximumSize.Width
            End If
        End If
        If Me.MaximumSize.Height > 0 Then
            If proposedSize2.Height > MaximumSize.Height Then
                proposedSize2.Height = MaximumSize.Height
            End If
        End If

        Dim return_size As Size = Me.Size
        ' The same padding that the renderer subtracts from its bounds, so the content measured
        ' here fits the content rectangle that OnPaint receives.
        Dim pp As Size = button_render.get_padding(content_p, puff).Size
        If triangle_shape > triangle_direction.hidden Then
            pp.Width += mini_triangle_edge * 1.33333
        End If
        Dim cont As Size
        If _image IsNot Nothing Then
            cont = calc_content_size(proposedSize2 - pp)

            If option_image_resize Then
                ' Mirrors the side-by-side paint layout: the image gets at most a third of the
                ' content width (at least 16), and its resampled height can make the button taller
                ' than the text.
                cont.Height = Math.Max(cont.Height, get_size_to_resample(_image.Size, CInt(Math.Max(cont.Width / 3, 16)), Math.Max(cont.Height, 16)).Height)
            Else
                cont.Height = Math.Max(cont.Height, _image.Size.Height)
            End If

        Else
            cont = measurement_graphics.MeasureString(Text, Font, proposedSize2.Width - pp.Width).ToSize
            ' The extra pixel matches the +1 that OnPaint adds after measuring text.
            cont.Width += 1
        End If
        return_size = cont + pp

        ' Docked controls take the proposed length along the docked edge, ignoring proposals of 1
        ' or less and of 65535 or more. Fill returns the proposal unchanged and skips the
        ' MinimumSize clamp.
        Select Case Dock
            Case DockStyle.Bottom, DockStyle.Top
                If proposedSize.Width > 1 AndAlso proposedSize.Width < 65535 Then
                    return_size.Width = proposedSize.Width
                End If
            Case DockStyle.Fill
                Return proposedSize
            Case DockStyle.Left, DockStyle.Right
                If proposedSize.Height > 1 AndAlso proposedSize.Height < 65535 Then
                    return_size.Height = proposedSize.Height
                End If
        End Select
        ' MinimumSize is applied last, so it overrides both the measured and the docked sizes.
        ' MaximumSize only limited the measuring area above.
        If return_size.Width < MinimumSize.Width Then
            return_size.Width = MinimumSize.Width
        End If
        If return_size.Height < MinimumSize.Height Then
            return_size.Height = MinimumSize.Height
        End If

        Return return_size
    End Function
    ''' <summary>
    ''' Called only while _image is set. Without text, the content is just the image, fitted to at
    ''' least 16 in each direction when option_image_resize is on. With text, the image gets at most
    ''' a third of the width, the text wraps in what remains after the image and image_text_padding,
    ''' and the height is the taller of the two.
    ''' </summary>
    Private Function calc_content_size(content_size As Size) As Size
        If String.IsNullOrEmpty(Text) Then
            Dim size As Size
            If option_image_resize Then
                size = get_size_to_resample(_image.Size, Math.Max(content_size.Width, 16), Math.Max(content_size.Height, 16))
            Else
                size = _image.Size
            End If
            Return size

        Else
            Dim isize As Size
            If option_image_resize Then
                isize = get_size_to_resample(_image.Size, CInt(Math.Max(content_size.Width / 3, 16)), Math.Max(content_size.Height, 16))
            Else
                isize = _image.Size
            End If

            Dim tsize = measurement_graphics.MeasureString(Text, Font, content_size.Width - isize.Width - image_text_padding).ToSize
            tsize.Width += isize.Width + 1 + image_text_padding

            tsize.Height = Math.Max(isize.Height, tsize.Height)
            Return tsize
        End If
    End Function
    ''' <summary>
    ''' Paints in a fixed order, each step drawing over the earlier ones: renderer background and
    ''' face, progress bar, focus rectangle, triangle marker, inner-button image, then image and
    ''' text. content_rect shrinks when the marker is placed, so image and text are laid out beside
    ''' it.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        If check_body() = False Then
            MyBase.OnPaint(e)
            Exit Sub
        End If

        Dim real_back_rect As Rectangle
        Dim content_rect As Rectangle
        ' A checked button (default_pressed) always shows the pressed face, whatever current_state
        ' is, plus an inner outline when puff is positive.
        If default_pressed Then
            With body.render(e.Graphics, button.button_state.pressed)
                real_back_rect = .First
                content_rect = .Last
            End With
            If _puff > 0 Then
                ' The outline width is half the left content padding, and the rectangle is inset
                ' by half of that width. Padding 4 gives a 2-pixel pen inset by 1; padding 2 gives
                ' a 1-pixel pen inset by 0.
                Dim add = CInt(content_p.Left / 2)

                Dim rec_f = real_back_rect
                rec_f.Inflate(-add \ 2, -add \ 2)
                Using edge_pen As New Pen(button_checked_edge_color, add)
                    e.Graphics.DrawRectangle(edge_pen, rec_f)
                End Using
            End If
        Else
            Dim state = current_state
            ' With option_focus_is_hover, a focused button showing focus cues is painted as
            ' hovered, in place of the dotted rectangle drawn further down.
            If option_focus_is_hover Then
                If show_focus_rect AndAlso Focused Then state = button.button_state.hover
            End If

            With body.render(e.Graphics, state)
                real_back_rect = .First
                content_rect = .Last
            End With
        End If


        Dim foreBrush As SolidBrush
        If Enabled Then
            foreBrush = New SolidBrush(ForeColor)
        Else
            ' Disabled text uses a color produced by fade from ForeColor and BackColor; the same
            ' value dims the image overlay and the triangle.
            foreBrush = New SolidBrush(fade(ForeColor, BackColor, 192))
        End If


        ' A face or content area of one pixel or less leaves nothing to lay out. The brush is
        ' disposed here because the dispose at the end of the method is skipped.
        If real_back_rect.Size.Width <= 1 OrElse real_back_rect.Size.Height <= 1 OrElse content_rect.Size.Width <= 1 OrElse content_rect.Size.Height <= 1 Then
            foreBrush.Dispose()
            Return
        End If

        If _progress > 0 Then
            Dim progress_width = CInt(real_back_rect.Width * _progress)
            If progress_width > 0 Then
                Dim prog_rect = real_back_rect
                prog_rect.Width = progress_width
                Using prog_brush As New SolidBrush(fade(ForeColor, BackColor, 208))
                    e.Graphics.FillRectangle(prog_brush, prog_rect)
                End Using
            End If
        End If
        If Not option_focus_is_hover AndAlso show_focus_rect AndAlso Focused Then
            Dim real_back_rect_f = real_back_rect
            real_back_rect_f.Inflate(-1, -1)

            ' The pen is not disposed here, because get_focus_pen returns shared cached pens.
            e.Graphics.DrawRectangle(get_focus_pen(BackColor.GetBrightness), real_back_rect_f)
        End If

        If triangle_shape > triangle_direction.hidden Then
            ' The marker is a square of mini_triangle_edge pixels, placed at the content's right
            ' edge and centered vertically. content_rect then loses the edge plus a third of it.
            ' With edge 7 and content width 94, the width becomes 87, and then 85 after 84.67 is
            ' rounded.
            Dim triangle_size_side = mini_triangle_edge
            check_triangle_buff_to_size(New Size(triangle_size_side, triangle_size_side))
            If can_use(buff_triangle_image) Then
                content_rect.Width -= triangle_size_side
                Dim mini_triangle_location = New Point(content_rect.Right, content_rect.Top + (content_rect.Height - triangle_size_side) \ 2)
                e.Graphics.DrawImageUnscaled(buff_triangle_image, mini_triangle_location)
                content_rect.Width -= triangle_size_side / 3
            End If
        End If
        If additional_inner_button AndAlso additional_inner_button_image IsNot Nothing Then
            ' Here state is the control's state property, because the local of that name belongs
            ' to the earlier Else block. hover is 1 and pressed is 2, so the bitwise test is
            ' nonzero exactly in those states. The strip is also shown when show_always is set,
            ' and in the designer.
            If (state And (button_state.hover Or button_state.pressed)) <> 0 OrElse additional_inner_button_show_always OrElse DesignMode Then
                ' get_additional_place_rect also stores the rectangle that the mouse handlers
                ' hit-test, so hit-testing follows the last painted position.
                Dim add_rect = get_additional_place_rect(content_rect)
                Dim ssize = get_size_to_resample(additional_inner_button_image.Size, add_rect.Width, add_rect.Height)
                ' Centers the fitted image in its strip: a 24x24 area holding a 20x20 image is
                ' offset by 2 on each axis.
                add_rect.Location = New Point(add_rect.X + (CInt(add_rect.Width - ssize.Width) \ 2), add_rect.Y + (CInt(add_rect.Height - ssize.Height) \ 2))
                add_rect.Size = ssize
                If additional_inner_button_hover Then
                    e.Graphics.DrawImageUnscaled(get_buff_additional_place_image_to_size(ssize, CByte(additional_inner_button_active_tint)), add_rect.Location)
                Else
                    e.Graphics.DrawImageUnscaled(get_buff_additional_place_image_to_size(ssize, CByte(additional_inner_button_inactive_tint)), add_rect.Location)
                End If
            End If
        End If

        e.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit

        If Not String.IsNullOrWhiteSpace(Me.Text) Then
            If _image IsNot Nothing Then
                ' Chooses between two layouts. Image and text sit side by side when AutoSize is on
                ' or the content is more than 1.35 times wider than tall; otherwise the image is
                ' stacked above the text. A 94x24 area has a ratio of 3.9 and uses side by side.
                If _auto_size OrElse content_rect.Width / content_rect.Height > 1.35 Then
                    Dim isize As Size
                    If option_image_resize Then
                        isize = get_size_to_resample(_image.Size, CInt(content_rect.Width / 3), content_rect.Height)
                    Else
                        isize = _image.Size
                    End If
                    Dim text_size = e.Graphics.MeasureString(Text, Font, content_rect.Width - isize.Width - image_text_padding).ToSize
                    text_size.Width += 1
                    text_size.Height = Math.Max(isize.Height, text_size.Height)
                    ' The combined box is capped at the content width, so alignment works with at
                    ' most the available width.
                    Dim text_icon_box_size = New Size(Math.Min(isize.Width + text_size.Width + image_text_padding, content_rect.Width), text_size.Height)

                    Dim ti_location = get_aligned_location(text_icon_box_size, content_rect, content_a)

                    Dim icon_place = New Rectangle(ti_location, text_icon_box_size)
                    check_buff_to_size(isize)
                    If can_use(buff_image) Then
                        ' The image keeps the box's left edge, and its vertical position comes
                        ' from aligning its own size inside the box with the same alignment.
                        e.Graphics.DrawImageUnscaled(buff_image, ti_location.X, get_aligned_location(isize, icon_place, content_a).Y)
                    End If
                    ' The text starts after the image width plus image_text_padding.
                    ti_location += New Size(isize.Width + image_text_padding, 0)

                    Dim text_rect = New Rectangle(ti_location, text_size)
                    print_text(e.Graphics, text_rect, StringAlignment.Near, StringAlignment.Center, Me.Text, Font, foreBrush)
                Else
                    Dim text_size = e.Graphics.MeasureString(Text, Font, content_rect.Width).ToSize
                    text_size.Width += 1

                    Dim isize As Size
                    If option_image_resize Then
                        ' In the stacked layout, the image may use the full width but only the
                        ' height left over after the text.
                        isize = get_size_to_resample(_image.Size, content_rect.Width, content_rect.Height - text_size.Height)
                    Else
                        isize = _image.Size
                    End If

                    Dim text_icon_box_size = New Size(Math.Max(isize.Width, text_size.Width), isize.Height + text_size.Height + image_text_padding)

                    Dim ti_location = get_aligned_location(text_icon_box_size, content_rect, content_a)

                    Dim icon_place = New Rectangle(ti_location, text_icon_box_size)
                    check_buff_to_size(isize)
                    If can_use(buff_image) Then
                        e.Graphics.DrawImageUnscaled(buff_image, get_aligned_location(isize, icon_place, content_a).X, ti_location.Y)
                    End If


                    ' The text goes below the image, separated by image_text_padding, and is
                    ' centered horizontally.
                    ti_location = New Point(ti_location.X, ti_location.Y + isize.Height + image_text_padding)

                    Dim text_rect = New Rectangle(ti_location, text_size)
                    print_text(e.Graphics, text_rect, StringAlignment.Center, StringAlignment.Near, Me.Text, Font, foreBrush)
                End If
            Else
                Dim text_rec = content_rect

                ' Text without an image uses the whole content rectangle, with alignment split
                ' from content_align.
                print_text(e.Graphics, text_rec, horizontal_string_aligment(content_a), vartical_string_aligment(content_a), Me.Text, Font, foreBrush)
            End If
        Else
            If _image IsNot Nothing Then
                ' Image-only content is always fitted to the content rectangle, regardless of
                ' option_image_resize.
                Dim isize = get_size_to_resample(_image.Size, content_rect.Width, content_rect.Height)
                Dim imageleft = get_aligned_location(isize, content_rect, content_a)
                check_buff_to_size(isize)
                If can_use(buff_image) Then
                    e.Graphics.DrawImageUnscaled(buff_image, imageleft)
                End If
            End If
        End If

        foreBrush.Dispose()

        MyBase.OnPaint(e)
    End Sub

    ''' <summary>
    ''' Places a strip along the chosen edge of in_place. Top and Bottom strips span the full width,
    ''' with additional_inner_button_size as their height; Left and Right strips span the full
    ''' height, with it as their width. Example: content at 3,3 sized 94x24, with Right and size 24,
    ''' gives 73,3 sized 24x24. The result is saved for hit-testing.
    ''' </summary>
    Private Function get_additional_place_rect(in_place As Rectangle) As Rectangle
        Dim place_size As New Size(additional_inner_button_size, additional_inner_button_size)
        If additional_inner_button_position = TabAlignment.Top OrElse additional_inner_button_position = TabAlignment.Bottom Then
            place_size.Width = in_place.Width
        Else
            place_size.Height = in_place.Height
        End If
        Dim place_location = in_place.Location
        If additional_inner_button_position = TabAlignment.Bottom Then
            place_location.Y = in_place.Bottom - place_size.Height
        ElseIf additional_inner_button_position = TabAlignment.Right Then
            place_location.X = in_place.Right - place_size.Width
        End If
        last_additional_place_rect = New Rectangle(place_location, place_size)
        Return last_additional_place_rect
    End Function

    ''' <summary>
    ''' Leaving returns the state to normal even in the middle of a press, so the later MouseUp
    ''' finds no pressed state and raises no click.
    ''' </summary>
    Private Sub button_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        If state <> button_state.normal Then
            current_state = button_state.normal
            Refresh()
        End If
        If additional_inner_button_hover Then
            additional_inner_button_hover = False
            RaiseEvent additional_inner_button_mouse_leave(Me, e)
        End If
    End Sub
    Private mouse_button_down As MouseButtons
    Private Sub button_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        ' Only the left button, or the right one under mouse_right_click, presses the control. A
        ' second press while already pressed is ignored, so the timing is not reset.
        If e.Button = Windows.Forms.MouseButtons.Left OrElse (mouse_right_click AndAlso e.Button = Windows.Forms.MouseButtons.Right) Then
            If current_state = button_state.pressed Then Exit Sub

            mouse_button_down = e.Button
            current_state = button_state.pressed
            mouse_down_stopwatch = Stopwatch.StartNew

            ' The delay object is a Static local, created once per button and started on each
            ' press. After 1100 ms it marshals auto_hold_click onto the UI thread, provided the
            ' handle still exists.
            Static ty As New background.delay(1100, Sub()
                                                        If Me.IsHandleCreated Then BeginInvoke(New Action(AddressOf auto_hold_click))
                                                    End Sub)
            ty.start()

            ' A press inside the inner-button strip changes the state without repainting, so the
            ' face is not redrawn as pressed for it.
            If Not additional_inner_button OrElse Not last_additional_place_rect.Contains(e.Location) Then Refresh()
        End If
    End Sub
    Private mouse_down_stopwatch As Stopwatch
    ''' <summary>
    ''' Raises a click while the button is still held. It needs a running stopwatch, more than 1000
    ''' ms elapsed, the pressed state and the pointer still over the control. The arguments carry
    ''' the held button, location 0,0 and the elapsed milliseconds.
    ''' </summary>
    Private Sub auto_hold_click()
        If mouse_down_stopwatch Is Nothing OrElse mouse_down_stopwatch.ElapsedMilliseconds <= 1000 OrElse current_state <> button_state.pressed OrElse Not is_hovered Then Exit Sub

        Dim pt As Integer = mouse_down_stopwatch.ElapsedMilliseconds

        Dim mev As New MouseEventArgs(mouse_button_down, 1, 0, 0, 0)
        Dim btea = New button_click_event_arguments(mev, pt)
        click_selector(btea)

        ' Clearing the remembered button makes the eventual MouseUp skip its own click, so a long
        ' hold yields only this click.
        mouse_button_down = Windows.Forms.MouseButtons.None
    End Sub
    Private last_additional_place_rect As Rectangle
    Private Sub button_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        ' From normal, entering with the qualifying button already held goes straight to pressed;
        ' otherwise it goes to hover. Moves while in hover or pressed leave the state alone.
        If state = button_state.normal Then
            If e.Button = Windows.Forms.MouseButtons.Left OrElse (mouse_right_click AndAlso e.Button = Windows.Forms.MouseButtons.Right) Then
                current_state = button_state.pressed
            Else
                current_state = button_state.hover
            End If
            Refresh()
        End If
        ' Inner-strip tracking is skipped in the designer. Crossing the strip boundary swaps the
        ' cursor, raises the matching event and repaints so that the tint changes.
        If additional_inner_button AndAlso additional_inner_button_image IsNot Nothing AndAlso Not DesignMode Then
            If last_additional_place_rect.Contains(e.Location) Then
                If Not additional_inner_button_hover Then
                    Me.Cursor = additional_inner_button_cursor
                    additional_inner_button_hover = True
                    RaiseEvent additional_inner_button_mouse_enter(Me, e)
                    Refresh()
                End If
            Else
                If additional_inner_button_hover Then
                    Me.Cursor = Windows.Forms.Cursors.Default
                    additional_inner_button_hover = False
                    RaiseEvent additional_inner_button_mouse_leave(Me, e)
                    Refresh()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' A release over the control turns pressed into hover and raises a click carrying the press
    ''' duration, unless the auto-hold click already fired. A release outside the control ends in
    ''' normal with no click.
    ''' </summary>
    Private Sub button_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Left OrElse (mouse_right_click AndAlso e.Button = Windows.Forms.MouseButtons.Right) Then
            If state = button_state.pressed Then
                If is_hovered Then
                    current_state = button_state.hover
                    If mouse_button_down <> Windows.Forms.MouseButtons.None Then
                        Dim pt As Integer = 0

                        If mouse_down_stopwatch IsNot Nothing Then
                            pt = mouse_down_stopwatch.ElapsedMilliseconds
                        End If
                        Dim btea = New button_click_event_arguments(e, pt)
                        click_selector(btea)
                    End If
                Else
                    current_state = button_state.normal
                End If
                Refresh()
            End If
        End If

        ' The stopwatch is dropped only once no mouse button is down at all, so releasing one of
        ' several held buttons keeps the timing.
        If Control.MouseButtons = Windows.Forms.MouseButtons.None Then
            mouse_down_stopwatch = Nothing
        End If
    End Sub
    Private Sub button_TextChanged(sender As Object, e As EventArgs) Handles Me.TextChanged
        Refresh()
    End Sub
    Private Sub button_LostFocus(sender As Object, e As EventArgs) Handles Me.LostFocus
        ' Hover is kept while the pointer is still over the button; otherwise any hover or pressed
        ' state ends.
        If Not is_hovered Then current_state = button_state.normal
        Refresh()
    End Sub
    Public ReadOnly Property is_hovered As Boolean
        Get
            ' Compares screen coordinates with the current cursor position, so the answer does not
            ' depend on mouse capture or on the last mouse event received.
            Return RectangleToScreen(DisplayRectangle).Contains(MousePosition)
        End Get
    End Property
    Private key_down_stopwatch As Stopwatch
    Private Sub button_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Any key in reaction_keyboard_keys presses the button and starts timing; releasing a key
        ' of the same set then clicks.
        If button_click_event_arguments.reaction_keyboard_keys.Contains(e.KeyCode) Then
            key_down_stopwatch = Stopwatch.StartNew
            current_state = button_state.pressed
            Refresh()
        End If
    End Sub
    Private Sub button_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If button_click_event_arguments.reaction_keyboard_keys.Contains(e.KeyCode) Then
            Dim pt As Integer = 0

            If key_down_stopwatch IsNot Nothing Then
                pt = key_down_stopwatch.ElapsedMilliseconds
                key_down_stopwatch = Nothing
            End If

            ' A key release always clicks, even without a matching KeyDown, in which case the time
            ' is 0. It ends in normal rather than hover.
            current_state = button_state.normal
            Dim btea = New button_click_event_arguments(e, pt)
            ' The key decides which mouse button the arguments report, so Back and D3 reach
            ' on_right_click, and D2 reaches on_left_click as Middle.
            click_selector(btea)

            Refresh()
        End If
    End Sub
#End Region

#Region "props"
    ''' <summary>
    ''' Back color and parent both feed the colors the renderer has baked in, so the cached renderer
    ''' is discarded.
    ''' </summary>
    Private Sub button_BackColorChanged(sender As Object, e As EventArgs) Handles Me.BackColorChanged, Me.ParentChanged
        reset_body()
        If Visible Then Refresh()
    End Sub
    ''' <summary>
    ''' The enabled state changes the tint or gray-out of both cached bitmaps, so both are dropped
    ''' and rebuilt on the next paint.
    ''' </summary>
    Private Sub button_EnabledChanged(sender As Object, e As EventArgs) Handles Me.EnabledChanged
        If _image IsNot Nothing OrElse triangle_shape > triangle_direction.hidden Then
            buff_image = Nothing
            buff_triangle_image = Nothing
            Refresh()
        End If
    End Sub


    Private _auto_size As Boolean = False

    <RefreshProperties(RefreshProperties.None)>
    <Browsable(True)>
    <EditorBrowsable(EditorBrowsableState.Always)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    <DefaultValue(False)>
    <Description("Изменяет размер само")>
    Public Overrides Property AutoSize As Boolean
        Get
            Return _auto_size
        End Get
        Set(value As Boolean)
            If _auto_size = value Then Exit Property
            _auto_size = value

            MyBase.AutoSize = value

            If _auto_size Then auto_size()
        End Set
    End Property

    Private Protected _dialog_result As DialogResult = DialogResult.None
    Private Protected _is_default As Boolean = False
    <Browsable(True)>
    <DefaultValue(DialogResult.None)>
    <Description("результат если это закрытие диалога, чо")>
    Public Property DialogResult As DialogResult Implements IButtonControl.DialogResult
        Get
            Return _dialog_result
        End Get
        Set(value As DialogResult)
            _dialog_result = value

        End Set
    End Property
    ''' <summary>
    ''' Stores the default-button notification from the form in _is_default.
    ''' </summary>
    Public Sub NotifyDefault(value As Boolean) Implements IButtonControl.NotifyDefault
        _is_default = value
    End Sub
    ''' <summary>
    ''' Goes straight to on_left_click, bypassing click_selector, so it never raises right_click or
    ''' the inner-button click, and its argument is plain EventArgs.
    ''' </summary>
    Public Sub PerformClick() Implements IButtonControl.PerformClick
        on_left_click(New EventArgs)
    End Sub
#End Region


#Region "render"
    ''' <summary>
    ''' Applies the unconstrained preferred size and returns True only when Size actually changed.
    ''' Callers use False to trigger the renderer reset and repaint that a real resize would have
    ''' caused.
    ''' </summary>
    Public Function auto_size() As Boolean
        Dim prSize = GetPreferredSize(Drawing.Size.Empty)
        If Not prSize.IsEmpty AndAlso prSize <> Size Then
            Size = prSize
            Return True
        End If
        Return False
    End Function
    Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
        ' Re-applies the preferred size after layout passes caused by this control's own AutoSize
        ' or Size, so a size set from code snaps back while AutoSize is on. The nested layout
        ' caused by that resize finds the sizes equal and stops.
        If levent.AffectedComponent Is Me Then
            Select Case levent.AffectedProperty
                Case "AutoSize", "Size"
                    'Ну нельзя шоль автосайз менят?
                    If _auto_size Then
                        auto_size()
                    End If
            End Select
        End If
        MyBase.OnLayout(levent)
    End Sub

    ''' <summary>
    ''' Pixel metrics at the current DPI, which ScaleControl multiplies by the scaling factor.
    ''' default_pressed gives the checked look, which OnPaint draws as the pressed face whatever
    ''' current_state is.
    ''' </summary>
    Protected image_text_padding As Integer = 0
    Protected mini_triangle_edge As Integer = 7
    Protected default_pressed As Boolean = False
    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        If _auto_size Then
            auto_size()
        End If
    End Sub


    ''' <summary>
    ''' When the size is being scaled, puff, content padding, image_text_padding and
    ''' mini_triangle_edge are multiplied by the factor, and the integer ones are rounded. With
    ''' factor 1.5, an edge of 7 becomes 10, because 10.5 rounds to even.
    ''' </summary>
    Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
        If (specified And BoundsSpecified.Size) <> Nothing Then

            If factor.Width <> 1.0F OrElse factor.Height <> 1.0F Then

                Dim factor_w = factor.Width
                Dim factor_h = factor.Height

                _puff *= factor_w

                content_p = New Padding(content_p.Left * factor_w, content_p.Top * factor_h, content_p.Right * factor_w, content_p.Bottom * factor_h)
                image_text_padding *= factor_w
                mini_triangle_edge *= factor_w

            End If
        End If

        ' When scaling excludes the size, MinimumSize and MaximumSize are saved and restored
        ' around the base call, so that call cannot alter them.
        If (specified And BoundsSpecified.Size) = Nothing Then
            Dim oldmins = MinimumSize
            Dim oldmaxs = MaximumSize

            MyBase.ScaleControl(factor, specified)

            MinimumSize = oldmins
            MaximumSize = oldmaxs
        Else
            MyBase.ScaleControl(factor, specified)
        End If
    End Sub
    Protected Overrides Sub OnForeColorChanged(e As EventArgs)
        ' The triangle is always tinted with ForeColor, so its bitmap is always dropped; the image
        ' depends on ForeColor only under overlay_image_color.
        buff_triangle_image = Nothing
        If overlay_image_color Then
            buff_image = Nothing
        End If
        MyBase.OnForeColorChanged(e)
    End Sub
    Protected Overrides Sub OnFontChanged(e As EventArgs)
        If _auto_size Then auto_size()
        MyBase.OnFontChanged(e)
    End Sub
    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        ' The renderer's rectangles come from DisplayRectangle at construction, so every size
        ' change discards it. Several setters call this method directly to force the same rebuild.
        reset_body()
        If Visible Then Refresh()
        MyBase.OnSizeChanged(e)
    End Sub
    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        ' Becoming visible rebuilds the renderer, so it picks up parent colors that changed while
        ' the control was hidden.
        If Visible Then reset_body()
        MyBase.OnVisibleChanged(e)
    End Sub
#End Region

#Region "image"
    ''' <summary>
    ''' Bitmaps cached at the last painted size, already tinted or grayed. They are set to Nothing
    ''' wherever their inputs change and recreated lazily during paint.
    ''' </summary>
    Private Protected buff_image, buff_triangle_image As Bitmap
    Private Protected _image As Image = Nothing

    ''' <summary>
    ''' The condition evaluates as (_image set AndAlso buffer unusable) OrElse size differs. Each
    ''' caller in this class calls the method only while _image is set. The resampled copy is tinted
    ''' with ForeColor, or with the disabled color, under overlay_image_color; otherwise it is
    ''' grayed when disabled.
    ''' </summary>
    Private Sub check_buff_to_size(size As Size)
        If _image IsNot Nothing AndAlso Not can_use(buff_image) OrElse buff_image.Size <> size Then
            buff_image = resample(_image, size, bitmap_resample_quality.HighQuality)
            If can_use(buff_image) Then
                If overlay_image_color Then
                    If Enabled Then
                        overlay_color(buff_image, ForeColor, Nothing)
                    Else
                        overlay_color(buff_image, fade(ForeColor, BackColor, 192), Nothing)
                    End If
                Else
                    If Not Enabled Then make_gray(buff_image, 0.4F)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Caches the marker by size and by the direction stored in the bitmap's Tag. The resource is
    ''' used unrotated for down; right, top and left are rotations of it, top also flipped. The
    ''' result is tinted with ForeColor, or with the disabled color.
    ''' </summary>
    Private Sub check_triangle_buff_to_size(size As Size)
        If Not can_use(buff_triangle_image) OrElse buff_triangle_image.Size <> size OrElse Not triangle_shape.Equals(buff_triangle_image.Tag) Then

            If triangle_shape > triangle_direction.hidden Then
                buff_triangle_image = resample(My.Resources.micro_triangle, size, bitmap_resample_quality.HighQuality)
                Select Case triangle_shape
                    Case triangle_direction.down
                    Case triangle_direction.right
                        buff_triangle_image.RotateFlip(RotateFlipType.Rotate270FlipNone)
                    Case triangle_direction.top
                        buff_triangle_image.RotateFlip(RotateFlipType.Rotate180FlipX)
                    Case triangle_direction.left
                        buff_triangle_image.RotateFlip(RotateFlipType.Rotate90FlipNone)
                End Select
                buff_triangle_image.Tag = triangle_shape
                If Enabled Then
                    overlay_color(buff_triangle_image, ForeColor, Nothing)
                Else
                    overlay_color(buff_triangle_image, fade(ForeColor, BackColor, 192), Nothing)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Switches set by subclasses. option_image_resize fits images to the content area instead of
    ''' drawing them at their own size; option_focus_is_hover shows focus as a hover face.
    ''' </summary>
    Protected option_image_resize As Boolean = True
    Protected option_focus_is_hover As Boolean = False

    ''' <summary>
    ''' Per-button cache of the inner-strip image, kept in Static locals of an instance method. It
    ''' is rebuilt when the size, the source image (held in Tag) or the fade byte changes. The fade
    ''' is applied and recorded only under overlay_image_color; without it the image is drawn
    ''' untinted.
    ''' </summary>
    Private Function get_buff_additional_place_image_to_size(size As Size, Optional ByVal fade_to_BackColor_byte As Byte = 217) As Image
        Static buff_image_source_image As Bitmap = Nothing
        Static buff_image_source_fade_set As Byte = fade_to_BackColor_byte
        If additional_inner_button_image IsNot Nothing Then
            'Здесь применяется общая картинка
            If Not can_use(buff_image_source_image) OrElse
            buff_image_source_image.Size <> size OrElse
            Not buff_image_source_image.Tag Is additional_inner_button_image OrElse
            buff_image_source_fade_set <> fade_to_BackColor_byte Then

                buff_image_source_image = resample(additional_inner_button_image, size, bitmap_resample_quality.HighQuality)
                buff_image_source_image.Tag = additional_inner_button_image

                If overlay_image_color AndAlso can_use(buff_image_source_image) Then
                    buff_image_source_fade_set = fade_to_BackColor_byte
                    overlay_color(buff_image_source_image, fade(ForeColor, BackColor, buff_image_source_fade_set), Nothing)
                End If
            End If
        End If
        Return buff_image_source_image
    End Function

    <Category("Custom")>
    <Browsable(True)>
    <[ReadOnly](False)>
    <Bindable(True)>
    <DesignOnly(False)>
    <Description("Изменяет цвет картинки на цвет forecolor")>
    Public Overridable Property image_color_overlay As Boolean
        Get
            Return overlay_image_color
        End Get
        Set(value As Boolean)
            If overlay_image_color = value Then Exit Property
            buff_image = Nothing
            overlay_image_color = value
            Refresh()
        End Set
    End Property
    Private Protected overlay_image_color As Boolean = False

    <Category("Custom")>
    <Browsable(True)>
    <[ReadOnly](False)>
    <Bindable(False)>
    <DesignOnly(False)>
    <DefaultValue(False)>
    <Description("Нажим кнопки")>
    Public Overridable Property checked As Boolean
        Get
            Return default_pressed
        End Get
        Set(value As Boolean)
            If default_pressed = value Then Exit Property
            default_pressed = value
            Refresh()
        End Set
    End Property

#End Region

#Region "on action"
    ''' <summary>
    ''' Carries what click_selector and handlers need: where and with which mouse button the press
    ''' happened, the modifier keys, and how long the press was held, in milliseconds.
    ''' </summary>
    Public Class button_click_event_arguments
        Inherits EventArgs

        ''' <summary>
        ''' Keys that press and click a focused button; each one is mapped to a mouse button by the
        ''' keyboard constructor.
        ''' </summary>
        Public Shared reaction_keyboard_keys As Keys() = {Keys.Space, Keys.Enter, Keys.D1,
                                                          Keys.Back, Keys.D3, Keys.D2}

        Public ReadOnly hold_alt As Boolean = False
        Public ReadOnly hold_control As Boolean = False
        Public ReadOnly hold_shift As Boolean = False

        Public ReadOnly pressing_time_ms As Integer
        Public ReadOnly location As Point
        Public ReadOnly button As MouseButtons

        Friend ReadOnly source_event As EventArgs
        ''' <summary>
        ''' ModifierKeys is read at construction, that is when the release is processed, not when
        ''' the press began.
        ''' </summary>
        Public Sub New(e As MouseEventArgs, pressing_time As Integer)
            location = e.Location
            button = e.Button

            pressing_time_ms = pressing_time

            Dim mk = ModifierKeys
            hold_alt = (mk And Keys.Alt) <> 0
            hold_control = (mk And Keys.Control) <> 0
            hold_shift = (mk And Keys.Shift) <> 0
            source_event = e
        End Sub
        ''' <summary>
        ''' Keyboard clicks report location 0,0. Back and D3 map to Right; Enter, Space and D1 map
        ''' to Left; D2 maps to Middle. Any other key leaves the button value at None.
        ''' </summary>
        Public Sub New(e As KeyEventArgs, pressing_time As Integer)
            location = New Point(0, 0)

            Select Case e.KeyCode
                Case Keys.Back, Keys.D3
                    button = MouseButtons.Right
                Case Keys.Enter, Keys.Space, Keys.D1
                    button = MouseButtons.Left
                Case Keys.D2
                    button = MouseButtons.Middle
            End Select

            pressing_time_ms = pressing_time

            hold_alt = e.Alt
            hold_control = e.Control
            hold_shift = e.Shift
            source_event = e
        End Sub
    End Class
#End Region


    ''' <summary>
    ''' hidden is 0, so the code tests greater-than-hidden to mean that any marker is shown.
    ''' </summary>
    Public Enum triangle_direction
        hidden
        down
        right
        top
        left
    End Enum
    ''' <summary>
    ''' The values 0, 1 and 2 index the renderer's face and content arrays, and act as bit flags in
    ''' OnPaint's hover-or-pressed test.
    ''' </summary>
    Public Enum button_state
        normal
        hover
        pressed
    End Enum


    ''' <summary>
    ''' Fixed geometry for one size and color set. The constructor precomputes per-state face and
    ''' content rectangles and brushes once, and render then paints one state and returns its face
    ''' and content rectangles for the caller's layout.
    ''' </summary>
    Friend Class button_render
        Private Const minimum_puff As Integer = 0
        Private face_add As Integer
        Private body_add As Integer
        ''' <summary>
        ''' Base brightness shifts for face and body, multiplied by scale_color in the constructor:
        ''' scale 1 gives 80 and 37, while scale 0.5 gives 40 and 18, since 18.5 rounds to even.
        ''' </summary>
        Private Const face_add_source As Integer = 80
        Private Const body_add_source As Integer = 37

        Public state As button.button_state
        Public ReadOnly bounds As Rectangle
        Public ReadOnly puff As Integer
        Public ReadOnly scale_color As Single
        Public ReadOnly content_padding As Padding
        Public ReadOnly body_color As Color
        Public ReadOnly back_color As Color

        Private face_brush(2), body_brush(2) As SolidBrush
        Private back_brush As SolidBrush
        Private face(2), content(2) As Rectangle

        Private Shared ReadOnly default_content_padding As Padding = New Padding(2)

        Public Sub New(bounds As Rectangle, color As Color, parent_back_color As Color, content_padding As Padding, Optional ByVal puff As Integer = 1, Optional ByVal scale_color As Single = 1)
            Me.bounds = bounds
            Me.puff = puff
            Me.scale_color = scale_color
            Me.content_padding = content_padding
            Me.body_color = color
            Me.back_color = parent_back_color
            face_add = CInt(face_add_source * scale_color)
            body_add = CInt(body_add_source * scale_color)

            recalc_all()
        End Sub
        ''' <summary>
        ''' Content padding grown by puff on every side, with a negative puff treated as 0. Padding
        ''' 2 and puff 1 give 3 per side.
        ''' </summary>
        Protected Friend Shared Function get_padding(content_padding As Padding, puff As Integer) As Padding
            Dim addp = puff

            If addp < 0 Then
                addp = 0
            End If
            Return New Padding(content_padding.Left + addp, content_padding.Top + addp, content_padding.Right + addp, content_padding.Bottom + addp)
        End Function


        Private delta As Integer
        ''' <summary>
        ''' Faces are the bounds shrunk by twice the puff and placed at three offsets. For bounds
        ''' 0,0,100,30 and puff 1: hover face(1) is 0,0,98,28, normal face(0) sits at 1,1 and
        ''' pressed face(2) at 2,2. Content moves the same way: content(0) is 3,3,94,24, hover is at
        ''' 2,2 and pressed at 4,4.
        ''' </summary>
        Private Sub recalc_all()
            delta = Math.Max(puff, 0)

            Dim shift = delta
            Dim double_shift = shift + shift

            face(1) = New Rectangle(bounds.X, bounds.Y, bounds.Width - double_shift, bounds.Height - double_shift)


            face(0) = face(1)
            face(2) = face(1)
            face(0).Offset(shift, shift)
            face(2).Offset(double_shift, double_shift)

            Dim pp = get_padding(content_padding, puff)

            content(0) = New Rectangle(New Point(bounds.X + pp.Left, bounds.Y + pp.Top), bounds.Size - pp.Size)

            content(1) = content(0)
            content(2) = content(0)
            content(1).Offset(-shift, -shift)
            content(2).Offset(shift, shift)


            Dim addb = body_add
            Dim addf = face_add
            ' On a light background with a light body, the shifts are reversed and scaled to 70
            ' percent, so faces darken instead of brightening: 80 becomes -56, and 37 becomes -26
            ' after rounding.
            If back_color.GetBrightness > 0.5 Then
                If body_color.GetBrightness > 0.5 Then
                    addb = addb * -0.7
                    addf = addf * -0.7
                End If
            End If


            ' Three color cases. A body equal to the background gets shifted face and body brushes
            ' for every state. A body whose brightness differs from the background by more than
            ' 0.3 keeps its own color on every face, with a faded body edge. Otherwise, normal
            ' keeps the body color while hover and pressed use the shifted face.
            If body_color = back_color Then
                face_brush(1) = New SolidBrush(increase(body_color, addf))
                face_brush(0) = face_brush(1)
                face_brush(2) = face_brush(1)
                body_brush(1) = New SolidBrush(increase(body_color, addb))
                body_brush(0) = body_brush(1)
                body_brush(2) = body_brush(1)
            ElseIf Math.Abs(body_color.GetBrightness - back_color.GetBrightness) > 0.3 Then
                face_brush(0) = New SolidBrush(body_color)
                face_brush(1) = face_brush(0)
                face_brush(2) = face_brush(1)
                body_brush(0) = New SolidBrush(fade(body_color, back_color, 64))
                body_brush(1) = body_brush(0)
                body_brush(2) = body_brush(0)
            Else
                face_brush(1) = New SolidBrush(increase(body_color, addf))
                face_brush(0) = New SolidBrush(body_color)
                face_brush(2) = face_brush(1)
                body_brush(1) = New SolidBrush(increase(body_color, addb))
                body_brush(0) = body_brush(1)
                body_brush(2) = body_brush(1)
            End If
            ' Fallbacks for when shifting produced the body color unchanged: the edge brush
            ' becomes a blend of face and body, and the raised faces are moved slightly toward
            ' black.
            If body_color.ToArgb = body_brush(1).Color.ToArgb Then
                body_brush(1) = New SolidBrush(fade(face_brush(1).Color, body_color, 96))
                body_brush(0) = body_brush(1)
                body_brush(2) = body_brush(1)
            End If
            If body_color.ToArgb = face_brush(1).Color.ToArgb Then
                face_brush(1) = New SolidBrush(fade(face_brush(1).Color, Color.Black, 9))
                face_brush(2) = face_brush(1)
            End If
            back_brush = New SolidBrush(back_color)
        End Sub


        Function render(g As Graphics) As Rectangle()
            Return render(g, state)
        End Function
        ''' <summary>
        ''' First fills the bounds with the parent color. normal then fills the offset face, but
        ''' only when the body differs from the background. hover draws a body-colored polygon under
        ''' the raised face. pressed draws a two-sided edge line when puff is positive, then the
        ''' sunken face. Returns the face and content rectangles of that state, in that order.
        ''' </summary>
        Function render(g As Graphics, state As button.button_state) As Rectangle()
            g.FillRectangle(back_brush, bounds)

            Select Case state
                Case button.button_state.normal
                    If body_color <> back_color Then g.FillRectangle(face_brush(0), face(0))
                Case button.button_state.hover
                    ' A Static local in an instance method, so the polygon is built on the first
                    ' hover paint of each renderer. A new renderer is created whenever geometry
                    ' changes, so the stored points match face.
                    Static rec() As Point = {
                                            New Point(face(state).Right, face(state).Top),
                                            New Point(face(2).Right, face(2).Top),
                                            New Point(face(2).Right, face(2).Bottom),
                                            New Point(face(2).Left, face(2).Bottom),
                                            New Point(face(state).Left, face(state).Bottom),
                                            New Point(face(state).Left, face(state).Bottom)}

                    g.FillPolygon(body_brush(1), rec)

                    g.FillRectangle(face_brush(1), face(1))
                Case button.button_state.pressed
                    If puff > 0 Then
                        Static rec_pressed() As Point = {
                                               New Point(face(state).Left - 1, face(state).Bottom - 2),   'bottom left
                                               New Point(face(state).Left - 1, face(state).Top - 1),    'top left
                                               New Point(face(state).Right - 2, face(state).Top - 1) 'top right
                                               }
                        ' The edge pen is likewise created once per renderer and is not disposed
                        ' by render.
                        Static p As New Pen(body_brush(2))
                        g.DrawLines(p, rec_pressed)
                    End If
                    g.FillRectangle(face_brush(2), face(2))
            End Select

            Return {face(state), content(state)}
        End Function
    End Class


    ''' <summary>
    ''' Thin line control, docked to the top by default, that cannot be selected or clicked. Its
    ''' thickness is minimum_size across its dock direction.
    ''' </summary>
    Public Class menu_separator
        Inherits Control
        Public Sub New()
            Dock = DockStyle.Top
            Margin = New Padding(10, 7, 10, 7)
            [Size] = New Size(1, 1)

            SetAutoSizeMode(Windows.Forms.AutoSizeMode.GrowAndShrink)

            AutoSize = True
            ' All the listed styles are turned off in one call, including Selectable and the
            ' standard click handling.
            SetStyle(ControlStyles.ContainerControl Or
                     ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.Opaque Or
                     ControlStyles.StandardClick Or
                     ControlStyles.SupportsTransparentBackColor Or
                     ControlStyles.UseTextForAccessibility Or
                     ControlStyles.StandardDoubleClick Or ControlStyles.UserMouse Or ControlStyles.Selectable, False)
        End Sub
        Private minimum_size As Integer = 1
        ''' <summary>
        ''' Thickness follows the dock: Top or Bottom fixes the minimum height, and Left or Right
        ''' the minimum width. AutoSize with GrowAndShrink then keeps the control at that minimum
        ''' across the dock.
        ''' </summary>
        Protected Overrides Sub OnDockChanged(e As EventArgs)
            MyBase.OnDockChanged(e)

            Select Case Dock
                Case DockStyle.Top, DockStyle.Bottom
                    MinimumSize = New Size(1, minimum_size)
                Case DockStyle.Left, DockStyle.Right
                    MinimumSize = New Size(minimum_size, 1)
                Case Else
                    MinimumSize = New Size(1, 1)
            End Select

        End Sub
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' Fills the whole control with a color shifted by 96 away from BackColor: darker on
            ' light backgrounds, lighter on dark ones.
            If BackColor.GetBrightness > 0.5 Then
                e.Graphics.Clear(increase(BackColor, -96))
            Else
                e.Graphics.Clear(increase(BackColor, 96))
            End If

        End Sub

        Protected Overrides Sub OnParentChanged(e As EventArgs)
            ' Inside a panel_toolbar, the separator always starts a new flow line and is not right
            ' aligned.
            If Not Parent Is Nothing AndAlso TypeOf Parent Is panel_toolbar Then
                Dim _toolba As panel_toolbar = DirectCast(Parent, panel_toolbar)
                _toolba.Setflow_new_line(Me, True)
                _toolba.Setflow_right_align(Me, False)
            End If

            MyBase.OnParentChanged(e)
        End Sub

        ''' <summary>
        ''' Starts from MinimumSize and stretches along the docked edge to the proposed length. A
        ''' top-docked separator therefore gets the container's width and a height of minimum_size.
        ''' </summary>
        Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
            Dim proposedSize2 = proposedSize
            If proposedSize2.Width <= 1 Then proposedSize2.Width = Integer.MaxValue
            If proposedSize2.Height <= 1 Then proposedSize2.Height = Integer.MaxValue

            Dim return_size As Size = Me.MinimumSize


            Select Case Dock
                Case DockStyle.Bottom, DockStyle.Top
                    If proposedSize.Width > 1 AndAlso proposedSize.Width < 65535 Then
                        return_size.Width = proposedSize.Width
                    End If
                Case DockStyle.Fill
                    Return proposedSize
                Case DockStyle.Left, DockStyle.Right
                    If proposedSize.Height > 1 AndAlso proposedSize.Height < 65535 Then
                        return_size.Height = proposedSize.Height
                    End If
            End Select
            If return_size.Width < MinimumSize.Width Then
                return_size.Width = MinimumSize.Width
            End If
            If return_size.Height < MinimumSize.Height Then
                return_size.Height = MinimumSize.Height
            End If

            Return return_size
        End Function
        Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
            ' Only a horizontal factor scales the thickness, and OnDockChanged re-applies it to
            ' MinimumSize. The value is rounded, so 1 scaled by 1.25 stays 1.
            If factor.Width <> 1.0F Then
                minimum_size *= factor.Width
                OnDockChanged(New EventArgs)
            End If
            MyBase.ScaleControl(factor, specified)
        End Sub
    End Class

    ''' <summary>
    ''' Button that owns a popup_window sub menu. A left click opens the menu on the side given by
    ''' triangle_shape, and the button keeps the checked look while the menu is visible. With
    ''' auto_show_sub_menu, hovering opens the menu after the system menu delay, and hovering a
    ''' sibling hides it.
    ''' </summary>
    Public Class sub_menu_holder_button
        Inherits check_text


        Protected auto_show_sub_menu As Boolean = False

        Public Event query_sub_menu As EventHandler(Of query_sub_menu_args)

        ''' <summary>
        ''' While the menu is visible, the button keeps the checked look. When the menu hides while
        ''' the pointer is still over the button, the look is cleared after 400 ms through
        ''' hide_call_back. A click arriving while that delay runs stops it and does not reopen the
        ''' menu.
        ''' </summary>
        Protected Overridable Sub sub_menu_visible_change(sender As Object, argument As EventArgs)
            If _sub_menu IsNot Nothing AndAlso _sub_menu.Visible Then
                If hide_call_back IsNot Nothing Then hide_call_back.stop()
                If Not default_pressed Then
                    default_pressed = True
                    Refresh()
                End If
            Else
                If is_hovered Then
                    If hide_call_back Is Nothing Then hide_call_back = New background.delay_control(Me, 400, Sub()
                                                                                                                        default_pressed = False
                                                                                                                        Refresh()
                                                                                                                    End Sub)
                    hide_call_back.start()
                Else
                    default_pressed = False
                    Refresh()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Entering any control of the sub menu cancels a pending hide that was started by hovering
        ''' a sibling.
        ''' </summary>
        Protected Overridable Sub sub_menu_mouse_enter(sender As Object, argument As EventArgs)
            If Not hide_delay Is Nothing Then hide_delay.stop()
        End Sub
        ''' <summary>
        ''' Attaches or detaches the visibility handler, and the mouse-enter handler on the menu and
        ''' every nested child. The children are walked at call time, so controls added to the menu
        ''' afterwards are not covered.
        ''' </summary>
        Private Sub upgrade_handlers(append As Boolean)
            If append Then
                AddHandler _sub_menu.VisibleChanged, AddressOf sub_menu_visible_change
                recursive_append_mouse_enter_handler(_sub_menu, AddressOf sub_menu_mouse_enter)
            Else
                RemoveHandler _sub_menu.VisibleChanged, AddressOf sub_menu_visible_change
                recursive_remove_mouse_enter_handler(_sub_menu, AddressOf sub_menu_mouse_enter)
            End If
        End Sub

        Private Shared Sub recursive_append_mouse_enter_handler(ctl As Control, act As EventHandler)
            For Each item As Control In ctl.Controls
                recursive_append_mouse_enter_handler(item, act)
            Next
            AddHandler ctl.MouseEnter, act
        End Sub
        Private Shared Sub recursive_remove_mouse_enter_handler(ctl As Control, act As EventHandler)
            For Each item As Control In ctl.Controls
                recursive_remove_mouse_enter_handler(item, act)
            Next
            RemoveHandler ctl.MouseEnter, act
        End Sub


        Private _sub_menu As popup_window
        ''' <summary>
        ''' When no menu is held and a marker is shown, handlers of query_sub_menu are asked for
        ''' one. A supplied menu is kept only until it next hides; remove_sub then detaches the
        ''' handlers and clears the field, so the next access queries again.
        ''' </summary>
        Public Property sub_menu() As popup_window
            Get
                If _sub_menu Is Nothing AndAlso Not triangle_shape = triangle_direction.hidden Then
                    Dim qargs = New query_sub_menu_args

                    RaiseEvent query_sub_menu(Me, qargs)


                    If qargs.sub_menu IsNot Nothing Then
                        ' The lambda is stored once per button as a Static local, so the same
                        ' delegate instance can later be removed from VisibleChanged.
                        Static remove_sub As EventHandler = Sub()
                                                                If _sub_menu IsNot Nothing AndAlso Not _sub_menu.Visible Then
                                                                    RemoveHandler _sub_menu.VisibleChanged, remove_sub
                                                                    upgrade_handlers(False)
                                                                    _sub_menu = Nothing
                                                                End If
                                                            End Sub
                        _sub_menu = qargs.sub_menu
                        upgrade_handlers(True)
                        AddHandler _sub_menu.VisibleChanged, remove_sub

                    End If
                End If
                Return _sub_menu
            End Get
            Set(value As popup_window)
                ' Assigning a menu shows the marker, defaulting to right, and assigning Nothing
                ' hides it. The handlers of a replaced menu are detached first.
                If _sub_menu IsNot Nothing AndAlso _sub_menu IsNot value Then
                    upgrade_handlers(False)
                End If
                _sub_menu = value
                If _sub_menu Is Nothing Then
                    triangle_shape = triangle_direction.hidden
                Else
                    If triangle_shape = triangle_direction.hidden Then
                        triangle_shape = triangle_direction.right
                    End If
                    upgrade_handlers(True)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Without a menu this is an ordinary click. With a menu, it is shown when
        ''' auto_show_sub_menu is set or no hide delay is pending. A click during the 400 ms hide
        ''' delay instead cancels the delay and clears the pressed look.
        ''' </summary>
        Protected Overrides Sub on_left_click(e As EventArgs)
            If sub_menu Is Nothing Then
                MyBase.on_left_click(e)
            Else

                If auto_show_sub_menu OrElse hide_call_back Is Nothing OrElse Not hide_call_back.running Then
                    show_sub_menu()
                ElseIf Not hide_call_back Is Nothing Then
                    hide_call_back.stop()
                    default_pressed = False
                    Refresh()
                End If

            End If
        End Sub
        ''' <summary>
        ''' Does nothing when there is no menu or it is already visible. The marker direction picks
        ''' the popup placement, and hidden or any other value opens downward.
        ''' </summary>
        Protected Overridable Sub show_sub_menu()
            If _sub_menu Is Nothing OrElse _sub_menu.Visible Then Exit Sub
            Select Case triangle_shape
                Case triangle_direction.down
                    _sub_menu.show_down_up(Me)
                Case triangle_direction.top
                    _sub_menu.show_up_down(Me)
                Case triangle_direction.right
                    _sub_menu.show_right_left(Me)
                Case triangle_direction.left
                    _sub_menu.show_left_right(Me)
                Case Else
                    _sub_menu.show_down_up(Me)
            End Select
        End Sub

        Private show_delay, hide_delay, hide_call_back As background.delay_control
        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            MyBase.OnMouseEnter(e)
            If _sub_menu IsNot Nothing AndAlso auto_show_sub_menu Then
                Dim mstime As Integer
                ' Built on the first hover while a menu is held. The delay is the system menu show
                ' delay, capped at 5000 ms, and the sibling handlers are added only at that
                ' moment.
                If show_delay Is Nothing AndAlso globals.system_parameters_info(globals.SPI.SPI_GETMENUSHOWDELAY, 0, mstime, globals.SPIF.None) Then
                    mstime = Math.Min(mstime, 5000)

                    ' When the delay elapses, the menu opens only if the pointer is still over the
                    ' button.
                    show_delay = New background.delay_control(Me, mstime, Sub()
                                                                              If is_hovered Then
                                                                                  on_left_click(New EventArgs)
                                                                              End If
                                                                          End Sub)
                    For Each cctl As Control In Parent.Controls
                        If Not cctl Is Me Then
                            AddHandler cctl.MouseEnter, AddressOf mouse_enter_others
                        End If
                    Next
                End If
                If Not hide_delay Is Nothing Then hide_delay.stop()
                show_delay.start()
            End If
        End Sub
        ''' <summary>
        ''' Hovering a sibling cancels a pending open. If the menu is showing, it is hidden after
        ''' 500 ms, unless the pointer enters the menu first.
        ''' </summary>
        Private Sub mouse_enter_others(s As Object, e As EventArgs)
            If _sub_menu Is Nothing Then Exit Sub
            If Not show_delay Is Nothing Then show_delay.stop()

            If hide_delay Is Nothing Then hide_delay = New background.delay_control(Me, 500, Sub()
                                                                                     If _sub_menu IsNot Nothing Then _sub_menu.Hide()
                                                                                 End Sub)
            If _sub_menu.Visible Then hide_delay.start()

        End Sub
        ''' <summary>
        ''' Handlers assign sub_menu to supply a menu; leaving it Nothing means there is none.
        ''' </summary>
        Public Class query_sub_menu_args
            Inherits EventArgs
            Public sub_menu As popup_window = Nothing
        End Class
    End Class
    ''' <summary>
    ''' Button whose image is reduced to fit a square of image_box_size pixels. The unreduced source
    ''' is kept in __image, so rescaling at a new DPI starts from the original.
    ''' </summary>
    Public Class icon_text
        Inherits button

        Protected Const default_image_box_size As Integer = 16
        Private _image_box_size As Integer
        <Category("Custom")>
        <Browsable(True)>
        <[ReadOnly](False)>
        <Bindable(False)>
        <DefaultValue(default_image_box_size)>
        <Description("Размер ребра квадрата в который вписывать image")>
        Public Property image_box_size As Integer
            Get
                Return _image_box_size
            End Get
            Set(value As Integer)
                _image_box_size = value
            End Set
        End Property


        Public Sub New()
            ' Sets the box size only; an image assigned earlier is not resampled by this setter.
            image_box_size = default_image_box_size
        End Sub

        Protected __image As Bitmap
        <RefreshProperties(RefreshProperties.All)>
        <DefaultValue(3)>
        <Description("Расстояние между картинкой и текстом")>
        Public Property image_margin As Integer
            Get
                Return MyBase.image_text_padding
            End Get
            Set(value As Integer)
                MyBase.image_text_padding = value
            End Set
        End Property
        ''' <summary>
        ''' An image larger than the box in either direction is resampled to the size
        ''' get_size_to_resample returns for the box. A box size of 0 or less skips this. The getter
        ''' returns the original that was assigned.
        ''' </summary>
        Public Overrides Property image As Image
            Get
                Return __image
            End Get
            Set(value As Image)
                If value IsNot Nothing AndAlso image_box_size > 0 AndAlso (value.Width > image_box_size OrElse value.Height > image_box_size) Then
                    MyBase.image = resample(value, get_size_to_resample(value.Size, image_box_size, 0), bitmap_resample_quality.HighQuality)
                Else
                    MyBase.image = value
                End If
                buff_image = Nothing

                __image = value
            End Set
        End Property
        ''' <summary>
        ''' Scales the box by the horizontal factor and reassigns the original image, so it is
        ''' resampled for the new box. The triangle cache is dropped because the base scaling
        ''' changes mini_triangle_edge.
        ''' </summary>
        Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
            If (specified And BoundsSpecified.Size) <> Nothing Then

                If factor.Width <> 1.0F OrElse factor.Height <> 1.0F Then

                    Dim factor_w = factor.Width

                    image_box_size *= factor_w
                    image = __image
                    buff_triangle_image = Nothing
                End If
            End If
            MyBase.ScaleControl(factor, specified)
        End Sub
    End Class


    ''' <summary>
    ''' Whenever no image of its own is set, the button shows a check, radio or menu-check picture,
    ''' chosen from the check flag. Generated pictures carry the Tag "auto", so the image getter can
    ''' report them as no image.
    ''' </summary>
    Public Class check_text
        Inherits icon_text
        Public Event check_change As EventHandler

        Protected _checked As Boolean = False
        Protected _can_check As Boolean = True

        Private _auto_click_check As Boolean

        ''' <summary>
        ''' When True, each left click toggles checked before the Click handlers run.
        ''' </summary>
        Public Property auto_click_check() As Boolean
            Get
                Return _auto_click_check
            End Get
            Set(value As Boolean)
                _auto_click_check = value
            End Set
        End Property
        Private _check_style As check_visible_style
        ''' <summary>
        ''' show_circle_mark and show_checkmark are aliases for radio_option and check_box.
        ''' </summary>
        Public Enum check_visible_style
            menu
            check_box
            radio_option
            show_circle_mark = radio_option
            show_checkmark = check_box
        End Enum
        <DefaultValue(check_visible_style.menu)>
        Public Property check_style() As check_visible_style
            Get
                Return _check_style
            End Get
            Set(value As check_visible_style)
                ' A style change drops both cached pictures and reassigns the own image, which is
                ' Nothing while automatic, so the new art is chosen.
                If _check_style = value Then Exit Property
                _check_style = value

                check_image = Nothing
                uncheck_image = Nothing
                image = __image
            End Set
        End Property

        Private check_image As Bitmap
        Private uncheck_image As Bitmap

        Public Sub New()
            MyBase.New()
            ' Defaults differ from button: images are tinted with ForeColor, a 3-pixel gap
            ' separates image and text, and the face is flat (puff 0).
            overlay_image_color = True
            image_text_padding = 3
            puff = 0

        End Sub
        Public Property can_be_checked() As Boolean
            Get
                Return _can_check
            End Get
            Set(value As Boolean)
                ' Turning checking on or off reassigns the own image, which switches between the
                ' generated picture and no picture.
                If value <> _can_check Then
                    _can_check = value
                    image = __image
                End If
            End Set
        End Property


        <Category("Custom")>
        <Browsable(True)>
        <[ReadOnly](False)>
        <Bindable(False)>
        <DesignOnly(False)>
        <DefaultValue(False)>
        <Description("Нажим кнопки")>
        Public Overridable Property pressed As Boolean
            Get
                Return default_pressed
            End Get
            Set(value As Boolean)
                If default_pressed = value Then Exit Property
                default_pressed = value
                Refresh()
            End Set
        End Property


        ''' <summary>
        ''' The real check state, separate from the pressed look. A change reassigns the image so
        ''' that the matching picture is shown, and then raises check_change.
        ''' </summary>
        Public Overrides Property checked As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                If _checked = value Then Exit Property
                _checked = value
                image = __image
                on_check_change(New EventArgs)
            End Set
        End Property
        Protected Overridable Sub on_check_change(e As EventArgs)
            RaiseEvent check_change(Me, e)
        End Sub

        Protected Overrides Sub on_left_click(e As EventArgs)
            If auto_click_check Then
                checked = Not checked
            End If
            MyBase.on_left_click(e)
        End Sub

        ''' <summary>
        ''' The getter hides generated pictures. In the setter, Nothing or an "auto" image, while
        ''' checkable, installs the current picture through icon_text and then sets __image to
        ''' Nothing, which marks the image as automatic. Any other value becomes the own image,
        ''' stored in __image by icon_text. This is why checked, check_style and can_be_checked
        ''' reassign image = __image.
        ''' </summary>
        Public Overrides Property image As Image
            Get
                If _image IsNot Nothing AndAlso _image.Tag = "auto" Then
                    Return Nothing
                End If
                Return _image
            End Get
            Set(value As Image)
                If (value Is Nothing OrElse value.Tag = "auto") AndAlso _can_check Then
                    MyBase.image = current_check_image()
                    __image = Nothing

                Else
                    MyBase.image = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Returns the cached checked or unchecked picture for the style. It is rebuilt when
        ''' missing, or when its width differs from a positive image_box_size; with a box size of 0
        ''' the resource is used at its own size. Returns Nothing when checking is off.
        ''' </summary>
        Protected Friend Overridable Function current_check_image() As Bitmap
            If Not _can_check Then Return Nothing

            If _checked Then
                If check_image Is Nothing OrElse (image_box_size > 0 AndAlso check_image.Width <> image_box_size) Then
                    Dim bmp As Bitmap
                    Select Case check_style
                        Case check_visible_style.check_box
                            bmp = My.Resources.checkbox_checked
                        Case check_visible_style.radio_option
                            bmp = My.Resources.radio_checked
                        Case Else
                            bmp = My.Resources.menu_checked
                    End Select

                    check_image = If(image_box_size > 0, resample(bmp, New Size(image_box_size, image_box_size), bitmap_resample_quality.HighQuality), bmp)
                    check_image.Tag = "auto"
                End If
                Return check_image
            Else
                If uncheck_image Is Nothing OrElse (image_box_size > 0 AndAlso uncheck_image.Width <> image_box_size) Then

                    Dim bmp As Bitmap
                    Select Case check_style
                        Case check_visible_style.check_box
                            bmp = My.Resources.checkbox_unchecked
                        Case check_visible_style.radio_option
                            bmp = My.Resources.radio_unchecked
                        Case Else
                            bmp = My.Resources.menu_unchecked
                    End Select

                    uncheck_image = If(image_box_size > 0, resample(bmp, New Size(image_box_size, image_box_size), bitmap_resample_quality.HighQuality), bmp)
                    uncheck_image.Tag = "auto"
                End If
                Return uncheck_image
            End If
        End Function
    End Class
    ''' <summary>
    ''' Menu entry preset: left aligned, top docked, flat, focus shown as hover, images at their own
    ''' size, and sub menus that open on hover.
    ''' </summary>
    Public Class menu_text
        Inherits sub_menu_holder_button

        Public Sub New()
            Me.New("default text", True, False)
        End Sub
        Public Sub New(text As String, Optional new_line As Boolean = True, Optional right_align As Boolean = False)
            Me.Text = text
            Me.Visible = True
            ' AutoSize is turned on only for non-blank text, so blank entries keep their set size.
            If Not String.IsNullOrWhiteSpace(text) Then Me.AutoSize = True

            option_focus_is_hover = True
            option_image_resize = False
            Me.new_line = new_line
            Me.right_align = right_align
            Me.Margin = New Padding(0)
            content_p = New Padding(2)
            content_a = ContentAlignment.MiddleLeft
            puff = 0

            dock = DockStyle.Top
            auto_show_sub_menu = True

        End Sub


        ''' <summary>
        ''' Follows owner_popup links from the popup_window holding this entry up to the outermost
        ''' one. Returns Nothing when the entry is not inside a popup_window.
        ''' </summary>
        Public Overridable ReadOnly Property top_menu() As popup_window
            Get
                If TypeOf TopLevelControl Is popup_window Then
                    Dim ss = DirectCast(TopLevelControl, popup_window)
                    While Not ss.owner_popup Is Nothing
                        ss = ss.owner_popup
                    End While
                    Return ss
                End If
                Return Nothing
            End Get
        End Property
        Public Overridable Sub close_menu()
            Dim ctxm = top_menu
            If ctxm IsNot Nothing Then
                ' Closes only the outermost popup found by top_menu; any nested popups are left to
                ' popup_window.
                ctxm.Close()
            End If
        End Sub

        <Localizable(True)>
        <RefreshProperties(RefreshProperties.Repaint)>
        <DefaultValue(DockStyle.Top)>
        Public Shadows Property dock As DockStyle
            Get
                Return MyBase.Dock
            End Get
            Set(value As DockStyle)
                MyBase.Dock = value
            End Set
        End Property
    End Class

    Public Class radio_button
        Inherits check_text
        Public Sub New()
            new_line = False
            right_align = False
            check_style = check_visible_style.radio_option
        End Sub

        ''' <summary>
        ''' After a radio_button is checked, every other radio_button directly inside the same
        ''' parent is unchecked. Unchecking triggers nothing here.
        ''' </summary>
        Protected Overrides Sub on_check_change(e As EventArgs)
            MyBase.on_check_change(e)
            If Parent Is Nothing OrElse Not _checked Then Exit Sub

            For Each ctl In Parent.Controls
                If TypeOf (ctl) Is radio_button AndAlso Not ctl Is Me Then
                    DirectCast(ctl, radio_button).checked = False
                End If
            Next
        End Sub
        ''' <summary>
        ''' Refuses to uncheck unless another radio_button in the same parent is checked, so a group
        ''' cannot be cleared by unchecking its checked member. Without a parent, or when checking,
        ''' the value is applied directly. With A checked and B unchecked, setting A to False is
        ''' ignored, while checking B unchecks A through on_check_change.
        ''' </summary>
        Public Overrides Property checked() As Boolean
            Get
                Return MyBase.checked
            End Get
            Set(value As Boolean)
                If Parent IsNot Nothing AndAlso Not value Then
                    For Each ctl In Parent.Controls
                        If TypeOf (ctl) Is radio_button AndAlso Not ctl Is Me Then
                            If DirectCast(ctl, radio_button)._checked Then
                                MyBase.checked = value
                                Exit Property
                            End If
                        End If
                    Next
                Else
                    MyBase.checked = value
                End If
            End Set
        End Property
    End Class
    ''' <summary>
    ''' check_text preset with check-box art, flowing inline with its siblings.
    ''' </summary>
    Public Class check_box
        Inherits check_text
        Public Sub New()
            new_line = False
            right_align = False
            check_style = check_visible_style.check_box
        End Sub
    End Class
    ''' <summary>
    ''' Image menu button preset: untinted images, optional fitting to the content area, a dotted
    ''' focus rectangle, and no docking.
    ''' </summary>
    Public Class menu_image
        Inherits sub_menu_holder_button
        Public Sub New(
                       Optional ByVal new_line As Boolean = True,
                       Optional ByVal right_align As Boolean = True,
                       Optional ByVal image_resize As Boolean = True
                   )
            overlay_image_color = False
            option_focus_is_hover = False
            option_image_resize = image_resize

            Dock = DockStyle.None
            MyBase.image_text_padding = 0
            Me.new_line = new_line
            Me.right_align = right_align
            Me.Visible = True
            Margin = New Padding(0)
            content_p = New Padding(2)
            content_a = ContentAlignment.MiddleLeft
            puff = 0
            ' A box size of 0 turns off icon_text's downscaling and check_text's picture
            ' resampling.
            image_box_size = 0

        End Sub
    End Class
End Class
End Namespace
