' Makes a form, or one control moved onto its form, fill the whole monitor it sits on without
' caption or frame, and later puts it back. fullscreen_form saves the window style and bounds,
' applies the caption-less style either at once or after a normal maximize, and then holds the
' window on its screen in two ways: the message hook rewrites requested moves and resizes to the
' full screen rectangle, and a one-second timer resets the bounds on the UI thread. Unhooking runs
' resume_normal, which writes back the saved style and bounds, rescaled if the screen changed, and
' raises after_exit_fullscreen. fullscreen_control first re-parents and docks the control and
' hides the form's other top-level controls, then reuses the same steps, and undoes its own
' changes before the base restore.
Imports core.extensions
Imports core.globals
Imports core.hook

Namespace hook
    ''' <summary>
    ''' Fullscreen is applied once, from the constructor, and restored once; is_fulled turns any
    ''' later resume_normal into nothing beyond dropping the timer.
    ''' </summary>
    Public Class fullscreen_form
        Inherits hook_base

        ''' <summary>
        ''' Protected Friend so fullscreen_control, which goes through the hwnd-only constructor,
        ''' can set the form itself.
        ''' </summary>
        Protected Friend frm As Form

        ''' <summary>
        ''' Style read before fullscreen and written back on restore.
        ''' </summary>
        Private old_ws As window_styles
        ''' <summary>
        ''' Contains no caption or sizing frame, so the window can cover the screen edge to edge.
        ''' </summary>
        Private fs_ws As window_styles

        ''' <summary>
        ''' Window bounds before fullscreen; resume_normal rescales them when the window has ended
        ''' up on another screen.
        ''' </summary>
        Private old_bounds As Rectangle
        ''' <summary>
        ''' Bounds of the screen being covered; proc replaces them when a position change lands
        ''' mostly on a different monitor.
        ''' </summary>
        Protected _display As Rectangle

        Public ReadOnly Property bounds As Rectangle
            Get
                Return _display
            End Get
        End Property

        ''' <summary>
        ''' True from the end of set_fullscreen until the first real restore; the erase-background
        ''' handler and correct_bounds read it.
        ''' </summary>
        Private is_fulled As Boolean = False
        ''' <summary>
        ''' Chooses the restore path in resume_normal; close can overwrite it just before disposing.
        ''' </summary>
        Protected animate As Boolean

        Private window_pos_control As Threading.Timer

        ''' <summary>
        ''' Hooks the window without changing it and leaves frm unset, so a subclass must set frm
        ''' and call set_fullscreen itself.
        ''' </summary>
        Protected Friend Sub New(hwnd As IntPtr)
            MyBase.New(hwnd)
        End Sub
        ''' <summary>
        ''' Reading frm.Handle creates the handle if it does not exist yet; fullscreen is applied
        ''' straight away.
        ''' </summary>
        Public Sub New(frm As Form, Optional animate_maximize As Boolean = True)
            MyBase.New(frm.Handle)
            Me.frm = frm

            set_fullscreen(animate_maximize)
        End Sub

        Protected Overridable Sub set_fullscreen(animate_maximize As Boolean)
            animate = animate_maximize
            ' Captured before any style change, while the window still has its normal frame and
            ' position.
            old_bounds = frm.Bounds

            ' Screen.GetBounds with a rectangle returns the screen holding the largest part of it.
            _display = Screen.GetBounds(frm.Bounds)

            old_ws = get_window_style(frm.Handle, window_long_flags.GWL_STYLE)
            fs_ws = window_styles.WS_VISIBLE Or window_styles.WS_CLIPCHILDREN Or window_styles.WS_MAXIMIZEBOX

            frm.SuspendLayout()
            Dim ownstyle = old_ws
            ' With animation the window is maximized through ShowWindow first, and the saved style
            ' gets WS_MAXIMIZE and WS_POPUPWINDOW added and caption and sizing frame removed.
            If animate_maximize Then
                ' Select Case 1 always enters its single branch.
                Select Case 1
                    Case 1
                        show_window(frm.Handle, show_window_commands.Maximize)
                        ownstyle = ownstyle Or window_styles.WS_MAXIMIZE Or window_styles.WS_POPUPWINDOW

                        ownstyle = ownstyle And Not (window_styles.WS_CAPTION Or window_styles.WS_SIZEFRAME)

                        set_window_style(frm.Handle, window_long_flags.GWL_STYLE, ownstyle)

                End Select
            Else
                ' Without animation fs_ws goes on at once and the window is moved to _display
                ' asynchronously, without redraw or bit copying; FrameChanged makes the new frame
                ' take effect.
                set_window_style(frm.Handle, window_long_flags.GWL_STYLE, fs_ws)
                set_window_pos(frm.Handle, IntPtr.Zero, _display.X, _display.Y, _display.Width, _display.Height, 0 Or set_window_pos_flags.AsynchronousWindowPosition Or set_window_pos_flags.DeferErase Or set_window_pos_flags.DoNotSendChangingEvent Or set_window_pos_flags.DoNotCopyBits Or set_window_pos_flags.FrameChanged Or set_window_pos_flags.DoNotRedraw)
            End If

            ' BeginInvoke runs this on the UI thread after the current call returns, so the
            ' maximize comes first; only then are fs_ws and the exact screen rectangle set.
            If animate_maximize Then
                '+ Postaction
                frm.BeginInvoke(Sub()
                                    set_window_style(frm.Handle, window_long_flags.GWL_STYLE, fs_ws)
                                    set_window_pos(frm.Handle, IntPtr.Zero, _display.X, _display.Y, _display.Width, _display.Height, 0 Or set_window_pos_flags.FrameChanged)
                                End Sub)
            End If

            is_fulled = True
            frm.ResumeLayout()

            ' Fires first after 1000 ms and then every 1000 ms on a thread-pool thread;
            ' correct_bounds only posts work to the UI thread. resume_normal disposes it.
            window_pos_control = New Threading.Timer(Sub(state) correct_bounds(), Nothing, 1000, 1000)
        End Sub

        ''' <summary>
        ''' The timer is dropped first so correct_bounds cannot snap the window back during the
        ''' restore. The window is left alone when its handle is gone or it is not full.
        ''' </summary>
        Protected Overridable Sub resume_normal()
            window_pos_control.try_dispose
            window_pos_control = Nothing

            If frm.IsHandleCreated AndAlso is_fulled Then
                is_fulled = False
                '+ Корректинровка в зависимости от разрешения
                Dim load_display = Screen.GetBounds(old_bounds)

                ' Example: saved at X 100, width 800 on a 1920x1080 screen at 0,0, now on a
                ' 2560x1440 screen at 1920,0: X = 1920 + 100/1920*2560 ≈ 2053, width ≈ 1067. "/"
                ' divides as floating point and the result is rounded on assignment to Integer.
                If _display <> load_display Then
                    old_bounds.X = _display.X + (old_bounds.X - load_display.X) / load_display.Width * _display.Width
                    old_bounds.Y = _display.Y + (old_bounds.Y - load_display.Y) / load_display.Height * _display.Height
                    old_bounds.Width = old_bounds.Width / load_display.Width * _display.Width
                    old_bounds.Height = old_bounds.Height / load_display.Height * _display.Height
                End If

                ' The animated path writes the saved style with WS_MAXIMIZE first, then the plain
                ' saved style and bounds; the other path adds DoNotCopyBits so old pixels are not
                ' copied into the restored frame.
                If animate Then
                    Dim ownstyle = old_ws Or window_styles.WS_MAXIMIZE
                    set_window_style(frm.Handle, window_long_flags.GWL_STYLE, ownstyle)

                    set_window_style(frm.Handle, window_long_flags.GWL_STYLE, old_ws)
                    set_window_pos(frm.Handle, IntPtr.Zero, old_bounds.X, old_bounds.Y, old_bounds.Width, old_bounds.Height, 0 Or set_window_pos_flags.FrameChanged)
                Else
                    set_window_style(frm.Handle, window_long_flags.GWL_STYLE, old_ws)
                    set_window_pos(frm.Handle, IntPtr.Zero, old_bounds.X, old_bounds.Y, old_bounds.Width, old_bounds.Height, 0 Or set_window_pos_flags.DoNotCopyBits Or set_window_pos_flags.FrameChanged)
                End If


                ' Raised only when a restore actually ran.
                RaiseEvent after_exit_fullscreen(Me, New EventArgs)
            End If
        End Sub


        Protected Overrides Function proc(ByRef msg As System.Windows.Forms.Message) As Boolean
            Select Case msg.Msg
                ' Outside fullscreen the result is set to 1, which by Win32 convention reports the
                ' background as erased, and True is returned; while full, False is returned and
                ' msg is untouched.
                Case WM_ERASEBKGND
                    'Предотвращение мигания?
                    If is_fulled Then
                        Return False
                    End If
                    msg.Result = CType(1, IntPtr)
                    Return True

                ' Both the pending and the completed position change go through the same rewrite.
                Case WM_WINDOWPOSCHANGING, WM_WINDOWPOSCHANGED
                    '+ Корректировка
                    Dim lp = msg.GetLParam(GetType(WINDOWPOS))
                    ' When lParam yields Nothing an empty WINDOWPOS with zero flags is used.
                    Dim wp = CType(If(lp Is Nothing, New WINDOWPOS, lp), WINDOWPOS)

                    ' Rewritten only when neither of the two lowest flag bits is set. The target
                    ' is the screen holding most of the requested rectangle, so moving the window
                    ' mostly onto another monitor switches fullscreen there and raises
                    ' bounds_change.
                    If (wp.flags And (3)) = 0 Then
                        Dim disp = Screen.GetBounds(New Rectangle(wp.x, wp.y, wp.cx, wp.cy))

                        If _display <> disp Then
                            _display = disp
                            RaiseEvent bounds_change(Me, New EventArgs)
                        End If


                        ' Example: a request for 100,50 with size 800x600 on a 1920x1080 monitor
                        ' at 0,0 becomes 0,0 with size 1920x1080.
                        wp.cx = disp.Width
                        wp.x = disp.X
                        wp.cy = disp.Height
                        wp.y = disp.Y

                        ' Writes the edited structure back into the message's buffer so the caller
                        ' sees the corrected rectangle; False means the old contents are not freed
                        ' first.
                        System.Runtime.InteropServices.Marshal.StructureToPtr(wp, msg.LParam, False)
                    End If
            End Select

            Return False
        End Function
        Protected Overrides Sub after_default_proc(msg As System.Windows.Forms.Message, ByRef result As IntPtr)
        End Sub
        Protected Overrides Sub before_unhook()
        End Sub
        ''' <summary>
        ''' Restoring the window is tied to unhooking.
        ''' </summary>
        Protected Overrides Sub after_unhook()
            resume_normal()
        End Sub

        Public Event after_exit_fullscreen As EventHandler
        Public Event bounds_change As EventHandler

        ''' <summary>
        ''' Stores the choice that resume_normal reads, then disposes this object.
        ''' </summary>
        Public Sub close(animate_window As Boolean)
            animate = animate_window
            Me.Dispose()
        End Sub


#Region "WIN32"
        Private Structure apiPOINT
            Public x As Integer
            Public y As Integer
            Public Sub New(ByVal x As Integer, ByVal y As Integer)
                Me.x = x
                Me.y = y
            End Sub
        End Structure

        ''' <summary>
        ''' Keeps the four edges as Win32 does; X and Y move the rectangle keeping its size, while
        ''' Left, Top, Right and Bottom move a single edge.
        ''' </summary>
        Private Structure apiRECT
#Region "Regular definition"
            Private _Left, _Top, _Right, _Bottom As Integer
            Public Sub New(ByVal Rectangle As System.Drawing.Rectangle)

                Me.New(Rectangle.Left, Rectangle.Top, Rectangle.Right, Rectangle.Bottom)
            End Sub

            Public Sub New(ByVal Left As Integer, ByVal Top As Integer, ByVal Right As Integer, ByVal Bottom As Integer)

                _Left = Left
                _Top = Top
                _Right = Right
                _Bottom = Bottom
            End Sub

            ''' <summary>
            ''' Example: Left 10, Right 110, X set to 50 gives Right 150, so width stays 100.
            ''' </summary>
            Public Property X() As Integer
                Get
                    Return _Left

                End Get
                Set(ByVal value As Integer)
                    _Right = _Right - _Left + value
                    _Left = value
                End Set
            End Property

            Public Property Y() As Integer
                Get
                    Return _Top
                End Get
                Set(ByVal value As Integer)
                    _Bottom = _Bottom - _Top + value
                    _Top = value
                End Set
            End Property

            Public Property Left() As Integer
                Get
                    Return _Left
                End Get
                Set(ByVal value As Integer)
                    _Left = value
                End Set
            End Property

            Public Property Top() As Integer
                Get
                    Return _Top
                End Get
                Set(ByVal value As Integer)
                    _Top = value
                End Set
            End Property

            Public Property Right() As Integer
                Get
                    Return _Right
                End Get
                Set(ByVal value As Integer)
                    _Right = value
                End Set

            End Property

            Public Property Bottom() As Integer
                Get
                    Return _Bottom
                End Get
                Set(ByVal value As Integer)
                    _Bottom = value
                End Set
            End Property
            ''' <summary>
            ''' Height and Width setters keep Top and Left and move Bottom and Right.
            ''' </summary>
            Public Property Height() As Integer
                Get
                    Return _Bottom - _Top
                End Get
                Set(ByVal value As Integer)
                    _Bottom = value + _Top
                End Set
            End Property

            Public Property Width() As Integer
                Get
                    Return _Right - _Left
                End Get
                Set(ByVal value As Integer)
                    _Right = value + _Left
                End Set
            End Property

            Public Property Location() As System.Drawing.Point
                Get
                    Return New Point(Left, Top)
                End Get
                Set(ByVal value As System.Drawing.Point)
                    _Right = _Right - _Left + value.X
                    _Bottom = _Bottom - _Top + value.Y
                    _Left = value.X
                    _Top = value.Y
                End Set
            End Property

            Public Property Size() As System.Drawing.Size
                Get

                    Return New Size(Width, Height)
                End Get
                Set(ByVal value As System.Drawing.Size)
                    _Right = value.Width + _Left
                    _Bottom = value.Height + _Top
                End Set
            End Property

            ''' <summary>
            ''' Converts between edge form and the origin-plus-size form of
            ''' System.Drawing.Rectangle.
            ''' </summary>
            Public Shared Widening Operator CType(ByVal Rectangle As apiRECT) As System.Drawing.Rectangle
                Return New System.Drawing.Rectangle(Rectangle.Left, Rectangle.Top, Rectangle.Width, Rectangle.Height)
            End Operator

            Public Shared Widening Operator CType(ByVal Rectangle As System.Drawing.Rectangle) As apiRECT
                Return New apiRECT(Rectangle.Left, Rectangle.Top, Rectangle.Right, Rectangle.Bottom)
            End Operator
            Public Shared Operator =(ByVal Rectangle1 As apiRECT, ByVal Rectangle2 As apiRECT) As Boolean
                Return Rectangle1.Equals(Rectangle2)
            End Operator

            Public Shared Operator <>(ByVal Rectangle1 As apiRECT, ByVal Rectangle2 As apiRECT) As Boolean
                Return Not Rectangle1.Equals(Rectangle2)
            End Operator

            Public Overrides Function ToString() As String
                Return "{Left: " & _Left & "; " & "top: " & _Top & "; Right: " & _Right & "; Bottom: " & _Bottom & "}"
            End Function

            Public Overloads Function Equals(ByVal Rectangle As apiRECT) As Boolean
                Return Rectangle.Left = _Left AndAlso Rectangle.Top = _Top AndAlso Rectangle.Right = _Right AndAlso Rectangle.Bottom = _Bottom
            End Function

            ''' <summary>
            ''' A Rectangle is converted before comparing, so Rectangle(10,20,100,50) equals the
            ''' apiRECT with edges 10,20,110,70.
            ''' </summary>
            Public Overrides Function Equals(ByVal [Object] As Object) As Boolean
                If TypeOf [Object] Is apiRECT Then
                    Return Equals(CType([Object], apiRECT))
                ElseIf TypeOf [Object] Is Rectangle Then

                    Return Equals(New apiRECT(CType([Object], Rectangle)))
                End If

                Return False
            End Function


#End Region
        End Structure

        Private Structure NCCALCSIZE_PARAMS
            <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=3)> _
            Public rgrc() As apiRECT
            Private array_info_1 As Integer
            Public lppos As WINDOWPOS
        End Structure

        Private Structure STYLESTRUCT
            Dim old_ws As window_styles
            Dim new_ws As window_styles
        End Structure
        Private Structure STYLESTRUCTEX
            Dim old_ws As window_styles_ex
            Dim new_ws As window_styles_ex
        End Structure

        <Runtime.InteropServices.DllImport("user32.dll")> _
        Public Shared Function DefWindowProc(ByVal hWnd As IntPtr, ByVal uMsg As UInt32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        End Function

        ''' <summary>
        ''' Field order and sizes follow Win32 WINDOWPOS, since proc reads it from lParam and writes
        ''' it back.
        ''' </summary>
        Private Structure WINDOWPOS
            Public hwnd As IntPtr
            Public hwndInsertAfter As IntPtr
            Public x As Int32
            Public y As Int32
            Public cx As Int32
            Public cy As Int32
            Public flags As UInt32
        End Structure
        Private Structure WINDOWPLACEMENT
            Public length As UInteger
            Public flags As UInteger
            Public showCmd As show_window_commands
            Public minPosition As apiPOINT
            Public maxPosition As apiPOINT
            Public normalPosition As apiRECT
        End Structure

        <Runtime.InteropServices.DllImport("user32.dll")> _
        Private Shared Function GetWindowPlacement(ByVal hWnd As IntPtr, ByRef lpwndpl As WINDOWPLACEMENT) As Boolean
        End Function
        <Runtime.InteropServices.DllImport("user32.dll")> _
        Private Shared Function SetWindowPlacement(ByVal hWnd As IntPtr, ByRef lpwndpl As WINDOWPLACEMENT) As Boolean
        End Function

#End Region

        ''' <summary>
        ''' Runs on the timer thread, so the check and any change are posted to the UI thread; the
        ''' form is set to the current screen bounds only when it differs and fullscreen is still
        ''' on.
        ''' </summary>
        Private Sub correct_bounds()
            frm.BeginInvoke(Sub()
                                If is_fulled Then
                                    Dim now_disp = Screen.FromHandle(frm.Handle).Bounds
                                    If frm.Bounds <> now_disp Then frm.Bounds = now_disp
                                End If
                            End Sub)
        End Sub
    End Class

    ''' <summary>
    ''' Makes one control fill a fullscreen form by moving it onto the form, docking it to Fill and
    ''' hiding the form's other top-level controls, and undoes this on restore.
    ''' </summary>
    Public Class fullscreen_control
        Inherits fullscreen_form

        ''' <summary>
        ''' old_bounds here holds the control's bounds; the base class keeps the window bounds in
        ''' its own private field of the same name.
        ''' </summary>
        Protected ctl As Control
        Private old_parent As Control
        Private old_form_elements() As Control
        Private old_form_elements_visible As Dictionary(Of Control, Boolean)

        Private old_index, old_dock As Integer
        Private old_bounds As Rectangle

        ''' <summary>
        ''' ctl must already sit on a form, and that form's handle is hooked before the checks below
        ''' run.
        ''' </summary>
        Public Sub New(ctl As Control, Optional animate_maximize As Boolean = True)
            MyBase.New(ctl.FindForm.Handle)
            frm = ctl.FindForm

            _display = Screen.GetBounds(frm.Bounds)

            ' A form itself has to use fullscreen_form.
            If frm Is ctl Then
                Throw New ArgumentException("ctl не должен быть формой, надо использовать fullscreen_form")
            End If
            Me.ctl = ctl

            set_fullscreen_control(animate_maximize)
        End Sub

        Protected Overridable Sub set_fullscreen_control(animate_maximize As Boolean)
            frm.SuspendLayout()

            old_parent = ctl.Parent
            ' Parent, child index, dock and bounds are saved so resume_normal can put the control
            ' back in the same place and z-order.
            old_index = old_parent.Controls.GetChildIndex(ctl)
            old_dock = ctl.Dock
            old_bounds = ctl.Bounds

            ' Snapshot of the form's direct children taken before ctl is added, so ctl appears in
            ' it only if it already was a direct child.
            ReDim old_form_elements(frm.Controls.Count - 1)
            old_form_elements_visible = New Dictionary(Of Control, Boolean)

            frm.Controls.CopyTo(old_form_elements, 0)

            ' Adding to frm.Controls removes the control from its previous parent's collection.
            If ctl.Parent IsNot frm Then frm.Controls.Add(ctl)

            ctl.Dock = DockStyle.Fill
            ctl.Visible = True
            ' Puts the control at the back of the z-order among the form's children.
            ctl.SendToBack()

            set_fullscreen(animate_maximize)

            ' Visibility is recorded for every snapshot control so restore can return each to its
            ' own state; ctl itself is never hidden.
            For Each ctlX In old_form_elements
                old_form_elements_visible.Add(ctlX, ctlX.Visible)
                If ctlX IsNot ctl Then ctlX.Visible = False
            Next

            frm.ResumeLayout()
        End Sub

        ''' <summary>
        ''' Controls are reset before the base restore so the form comes back out of fullscreen with
        ''' its normal contents.
        ''' </summary>
        Protected Overrides Sub resume_normal()
            If frm.IsHandleCreated Then
                frm.SuspendLayout()
                For Each kvp In old_form_elements_visible
                    kvp.Key.Visible = kvp.Value
                Next

                ctl.Dock = old_dock
                ctl.Bounds = old_bounds
                ' Moves ctl back from the form and restores its former index among the old
                ' parent's children.
                old_parent.Controls.Add(ctl)
                old_parent.Controls.SetChildIndex(ctl, old_index)

                MyBase.resume_normal()

                frm.resume_all_layout(True)
            End If
        End Sub
    End Class

End Namespace
