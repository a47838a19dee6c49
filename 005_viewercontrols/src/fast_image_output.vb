' Shows an off-screen GDI+ bitmap in a WinForms control by copying its pixels straight to the
' window with SetDIBitsToDevice during WM_PAINT, without calling the framework's own painting.
' Callers get a back buffer from get_normal_paint or the cached simple_paint, draw into its
' graphics, then call paint or update; these hand the buffer's bitmap and graphics to the
' control's inner_bitmap and inner_graphics and trigger a repaint. A resize or visibility change
' disposes that shared bitmap and raises query_redraw so the owner can render again at the new
' size. WndProc also routes gesture, touch and pointer messages to decoders in the gesture module
' and re-raises them as events with adjusted coordinates. The nested form class is a borderless
' window that paints its own bitmap the same way and forwards mouse input and a range of window
' messages to a receiving control.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports core
Imports core.extensions
Imports viewer_core.image
Imports System.Drawing.Imaging

''' <summary>
''' Paint-related control styles are set in BeginInit, not in the constructor, so they apply only
''' when the ISupportInitialize calls are made.
''' </summary>
Friend Class fast_image_output : Inherits Control : Implements ISupportInitialize
    Public Sub New()
        MyBase.New()
        ' Writes the touch field directly rather than through touch_enabled, whose setter reads
        ' Me.Handle and calls the touch registration API.
        gesture_enabled = False : _touch_enable = False
    End Sub

#Region "preserver"
    ''' <summary>
    ''' Size seen at the last handled resize; it decides whether the shared bitmap must be dropped
    ''' and which axes are reported as changed by query_redraw.
    ''' </summary>
    Private old_size As Size
#End Region
#Region "gesture"
    ''' <summary>
    ''' The two flags compare the new size with old_size; both are True on the first raise, since
    ''' old_size starts as an empty size and the handler only runs for positive width and height.
    ''' </summary>
    Public Event query_redraw(sender As fast_image_output, width_change As Boolean, height_change As Boolean)
    ''' <summary>
    ''' Raised from gest_proc with the gesture location already converted to client coordinates.
    ''' </summary>
    Public Event receive_gesture(sender As fast_image_output, gest As gesture.gesture.native_gest)
    ''' <summary>
    ''' Raised from touch_proc after every contact point has been shifted.
    ''' </summary>
    Public Event receive_touch(sender As fast_image_output, gest As gesture.gesture.touch_event_info)
    Private _gesture_enabled As Boolean, _touch_enable As Boolean
    <Category("Custom"), Browsable(True), [ReadOnly](False), DefaultValue(False), Description("Будем следить за жестами?")>
    Public Property gesture_enabled As Boolean
        Get
            Return _gesture_enabled
        End Get
        Set(value As Boolean)
            ' Only gates the gesture branches in WndProc; no window registration happens here.
            _gesture_enabled = value
        End Set
    End Property
    <Category("Custom"), Browsable(True), [ReadOnly](False), DefaultValue(False), Description("Будем следить за прикосновениями через сенсоры")>
    Public Property touch_enabled As Boolean
        Get
            Return _touch_enable
        End Get
        Set(value As Boolean)
            ' From W8_1 on, the window is registered or unregistered for touch input and the flag
            ' changes only when the API call returns True, so a failed call keeps the old value.
            ' On older systems the value goes to gesture_enabled instead and _touch_enable stays
            ' unchanged. Reading Me.Handle creates the window handle if it does not exist yet.
            If os_type >= core.globals.windows_version.W8_1 Then
                If value <> _touch_enable Then
                    If value Then
                        If gesture.gesture.RegisterTouchWindow(Me.Handle, Nothing) Then _touch_enable = True
                    Else
                        If gesture.gesture.UnregisterTouchWindow(Me.Handle) Then _touch_enable = False
                    End If
                End If
            Else
                gesture_enabled = value
            End If

        End Set
    End Property
#End Region

#Region "managed render"
    ''' <summary>
    ''' Bitmap and Graphics that WM_PAINT shows. normal_output assigns its own instances here by
    ''' reference, and the resize handler disposes them.
    ''' </summary>
    Private inner_bitmap As Bitmap, inner_graphics As Graphics
#End Region
    ''' <summary>
    ''' Owns a bitmap and a Graphics on it, with a fixed size and pixel format. When width or height
    ''' is not positive, or the format is DontCare, the constructor sets nothing, so bitmap and
    ''' graphics stay Nothing.
    ''' </summary>
    Public Class back_buffer : Implements IDisposable
        Public Sub New(size As Size, format As PixelFormat)
            If size.Width > 0 AndAlso size.Height > 0 AndAlso format <> Imaging.PixelFormat.DontCare Then
                bitmap = New Bitmap(size.Width, size.Height, format)
                graphics = Graphics.FromImage(bitmap)
                Me.size = size
                Me.format = format
                bytes_per_pixel = pixel_byte_length(format)
            End If
        End Sub
        ''' <summary>
        ''' Uses the same _gfx.can_use check that WndProc applies before painting.
        ''' </summary>
        Public Function is_disposed() As Boolean
            Return Not _gfx.can_use(bitmap)
        End Function

        ''' <summary>
        ''' After paint, these are the same instances the parent holds in inner_bitmap and
        ''' inner_graphics, so disposing the buffer also disposes what the control is showing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            bitmap.Dispose() : graphics.Dispose()
        End Sub
        Public ReadOnly bitmap As Bitmap, graphics As Graphics, size As Size, format As PixelFormat, bytes_per_pixel As Int32
    End Class

#Region "WM_msg"
    ''' <summary>
    ''' Win32 message numbers used by both WndProc overrides. WM_MOUSEMOVE through WM_MOUSEHWHEEL is
    ''' matched below as one contiguous range.
    ''' </summary>
    Const WM_PAINT As Int32 = 15, WM_NCPAINT As Int32 = 133, WM_ERASEBKGND As Int32 = 20, WM_MOUSEMOVE As Int32 = 512, _
        WM_LBUTTONDOWN As Int32 = 513, WM_LBUTTONUP As Int32 = 514, WM_LBUTTONDBLCLK As Int32 = 515, WM_RBUTTONDOWN As Int32 = 516, WM_RBUTTONUP As Int32 = 517, _
        WM_RBUTTONDBLCLK As Int32 = 518, WM_MBUTTONDOWN As Int32 = 519, WM_MBUTTONUP As Int32 = 520, WM_MBUTTONDBLCLK As Int32 = 521, _
        WM_MOUSEWHEEL As Int32 = 522, WM_XBUTTONDOWN As Int32 = 523, WM_XBUTTONUP As Int32 = 524, WM_XBUTTONDBLCLK As Int32 = 525, _
        WM_MOUSEHWHEEL As Int32 = 526, WM_NCMOUSEHOVER As Int32 = &H2A0, WM_MOUSEHOVER As Int32 = &H2A1, WM_NCMOUSELEAVE As Int32 = &H2A2, WM_MOUSELEAVE As Int32 = &H2A3, _
        WM_POINTERUPDATE As Int32 = &H245, WM_POINTERDOWN As Int32 = &H246, WM_POINTERUP As Int32 = &H247,
        WM_TABLET_DEFBASE As Int32 = &H2C0, WM_TABLET_QUERYSYSTEMGESTURESTA As Int32 = &H2CC
#End Region
    ''' <summary>
    ''' The debugger steps over this method instead of entering it on every window message.
    ''' </summary>
    <DebuggerStepThrough>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            ' A non-zero result tells Windows the background is already erased, so no fill happens
            ' between frames and the bitmap copy alone covers the window.
            Case WM_ERASEBKGND : m.Result = New IntPtr(-1)
            Case WM_PAINT
                ' When the bitmap is usable, painting is done entirely here and the base WndProc
                ' is skipped, so OnPaint and Paint handlers never run for this message.
                If _gfx.can_use(inner_bitmap) Then
                    ' The native data supplies width, height and the pixel pointer. The bit count
                    ' comes from the managed format: 32 for simple_paint's Format32bppRgb, or 24
                    ' for get_normal_paint's default.
                    Dim bitmap = common.get_native_data(inner_bitmap), hWnd = m.HWnd, pixel_format_size = Image.GetPixelFormatSize(inner_bitmap.PixelFormat)
                    ' BeginPaint and EndPaint are paired so the update region is validated;
                    ' without the pair Windows would keep sending WM_PAINT.
                    Dim ps As New PAINTSTRUCT : Dim hDevContext As IntPtr = BeginPaint(hWnd, ps)
                    Dim bmpInf As New BitmapInfo : bmpInf.bmiHeader = New BitmapInfoHeader
                    With bmpInf.bmiHeader
                        .biSize = Len(bmpInf)
                        .biBitCount = pixel_format_size
                        ' 0 is BI_RGB, meaning uncompressed pixels.
                        .biCompression = 0
                        ' A negative height marks a top-down DIB, so the row at Scan0 lands at the
                        ' top of the window, matching GDI+ row order.
                        .biHeight = -bitmap.Height
                        .biPlanes = 1
                        .biWidth = bitmap.Width
                        ' Copies every bitmap row to client origin 0,0 with no scaling. A bitmap
                        ' smaller than the control leaves the rest unpainted, which normal_output
                        ' avoids by handing over only buffers whose size equals the control size.
                        SetDIBitsToDevice(hDevContext, 0, 0, Me.Width, Me.Height, 0, 0, 0, bitmap.Height, bitmap.Scan0, bmpInf, 0)
                    End With
                    EndPaint(hWnd, ps)
                Else
                    MyBase.WndProc(m)
                End If
            Case gesture.gesture.WM_GESTURENOTIFY
                ' Gesture configuration is registered only while gesture_enabled is True; the
                ' message still goes to the base handler afterwards.
                If gesture_enabled Then gesture.gesture.register_gesture(m)
                MyBase.WndProc(m)
            Case gesture.gesture.WM_GESTURE
                ' The message counts as handled, with result 0, only when decode_gesture returns
                ' True; otherwise the base WndProc gets it unchanged.
                If gesture_enabled AndAlso gesture.gesture.decode_gesture(m, AddressOf gest_proc) Then m.Result = 0 Else MyBase.WndProc(m)
            Case gesture.gesture.WM_TOUCH, 577, 578
                ' 577 and 578 are handled together with WM_TOUCH through the same decoder and
                ' touch_proc.
                If _touch_enable AndAlso gesture.gesture.touch_decode(m, AddressOf touch_proc) Then m.Result = 0 Else MyBase.WndProc(m)
            Case WM_MOUSEMOVE To WM_MOUSEHWHEEL
                ' While touch is on, a mouse message is swallowed with result 0 when the top 24
                ' bits of the extra info equal the fixed signature and bit &H80 is set. For
                ' example, &HFF515780 matches and is dropped, while &HFF515700 goes on to the base
                ' handler.
                If _touch_enable Then
                    Dim wm As UIntPtr = GetMessageExtraInfo()
                    If (wm.ToUInt32 And &HFFFFFF00UI) = &HFF515700UI AndAlso (wm.ToUInt32 And &H80) <> 0 Then m.Result = 0 : Exit Select
                End If
                MyBase.WndProc(m)
            Case WM_POINTERDOWN, WM_POINTERUP, WM_POINTERUPDATE
                ' Pointer messages share touch_proc with WM_TOUCH, so both paths raise
                ' receive_touch.
                If _touch_enable AndAlso gesture.gesture.pointer_touch_decode(m, AddressOf touch_proc) Then m.Result = 0 Else MyBase.WndProc(m)
            ' While touch is on, this query gets a fixed reply value instead of the default
            ' handling.
            Case WM_TABLET_QUERYSYSTEMGESTURESTA : If _touch_enable Then m.Result = New IntPtr(&H1198319) Else MyBase.WndProc(m)
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub
    ''' <summary>
    ''' Offsets each point's bounds and location by the inverted screen position of the client
    ''' origin, then raises receive_touch. It always returns True, so WndProc sets result 0.
    ''' </summary>
    Private Function touch_proc(x As gesture.gesture.touch_event_info) As Boolean
        Dim shift As Drawing.Point = PointToScreen(Drawing.Point.Empty).invert
        For Each g In x.points : g.bounds.Offset(shift) : g.location.Offset(shift) : Next
        RaiseEvent receive_touch(Me, x) : Return True
    End Function
    ''' <summary>
    ''' PointToClient converts the gesture's screen location to client coordinates. The function
    ''' always returns True, so a decoded gesture is always reported as handled.
    ''' </summary>
    Private Function gest_proc(x As gesture.gesture.native_gest) As Boolean
        x.location = PointToClient(x.location)
        RaiseEvent receive_gesture(Me, x) : Return True
    End Function


#Region "render_by_self"
    ''' <summary>
    ''' Each call allocates a new, uncached buffer of the current control size. It returns Nothing
    ''' when either dimension is zero or negative.
    ''' </summary>
    Public Function get_normal_paint(Optional pixel_format As PixelFormat = Imaging.PixelFormat.Format24bppRgb) As normal_output
        If Size.Width > 0 Then If Size.Height > 0 Then Return New normal_output(Me, Size, pixel_format)
        Return Nothing
    End Function
    Private ds As normal_output
    ''' <summary>
    ''' Reuses the cached 32-bit buffer until it is disposed or the control size differs. For
    ''' example, at 800x600 a second call returns the same instance, and after a resize to 1024x600
    ''' a new one is built. The replaced buffer is not disposed here. A zero or negative dimension
    ''' clears the cache and returns Nothing.
    ''' </summary>
    Public Function simple_paint() As normal_output
        If Size.Width > 0 Then
            If Size.Height > 0 Then
                If ds Is Nothing OrElse ds.is_disposed OrElse Size <> ds.size Then ds = New normal_output(Me, Size, PixelFormat.Format32bppRgb)
            Else
                ds = Nothing
            End If
        Else
            ds = Nothing
        End If
        Return ds
    End Function
    ''' <summary>
    ''' Back buffer tied to one control. paint and update push it to the parent only while the
    ''' parent is visible and has exactly the size the buffer was created with, so a frame drawn
    ''' before a resize is silently dropped.
    ''' </summary>
    Public Class normal_output : Inherits back_buffer
        Private ReadOnly parent As fast_image_output
        Protected Friend Sub New(parent As fast_image_output, size As Size, format As PixelFormat)
            MyBase.New(size, format) : Me.parent = parent
        End Sub
        Public Sub paint()
            With parent
                ' Unqualified size, bitmap and graphics are this buffer's fields; only the dotted
                ' names refer to the control.
                If .Visible AndAlso .Size = size Then
                    .inner_bitmap = bitmap : .inner_graphics = graphics
                    ' From another thread, the invalidate and the synchronous Update are posted
                    ' with BeginInvoke, so paint returns before the frame is drawn. The field
                    ' handover above still happens on the calling thread.
                    If .InvokeRequired Then
                        .BeginInvoke(Sub()
                                         parent.Invalidate(False)
                                         parent.Update()
                                     End Sub)
                    Else
                        ' Invalidate(False) marks the whole client area without child controls,
                        ' and Update forces WM_PAINT to run now instead of waiting in the queue.
                        .Invalidate(False) : .Update()
                    End If
                End If
            End With
        End Sub
        ''' <summary>
        ''' Same handover as paint but without Invalidate, so only an area that is already invalid
        ''' gets repainted. On this single-line If, every statement after Then, including the
        ''' invoke, runs only under the visibility and size check.
        ''' </summary>
        Public Sub update()
            With parent
                If .Visible AndAlso .Size = size Then .inner_bitmap = bitmap : .inner_graphics = graphics : If .InvokeRequired Then .BeginInvoke(Sub() parent.Update()) Else .Update()
            End With
        End Sub
    End Class

#Region "export_api"
    ''' <summary>
    ''' Four one-byte fields in the order AlphaBlend takes them; the properties only wrap the
    ''' fields.
    ''' </summary>
    Public Structure BLENDFUNCTION
        Private _BlendOp As Byte           'AC_SRC_OVER (only option in standard use)
        Private _BlendFlags As Byte        'Must be 0
        Private _SourceConstantAlpha As Byte
        Private _AlphaFormat As Byte
        Public Property BlendOp() As Byte
            Get
                Return _BlendOp
            End Get
            Set(ByVal Value As Byte)
                _BlendOp = Value
            End Set
        End Property
        Public Property BlendFlags() As Byte
            Get
                Return _BlendFlags
            End Get
            Set(ByVal Value As Byte)
                _BlendFlags = Value
            End Set
        End Property
        Public Property SourceConstantAlpha() As Byte
            Get
                Return _SourceConstantAlpha
            End Get
            Set(ByVal Value As Byte)
                _SourceConstantAlpha = Value
            End Set
        End Property
        Public Property AlphaFormat() As Byte
            Get
                Return _AlphaFormat
            End Get
            Set(ByVal Value As Byte)
                _AlphaFormat = Value
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' Win32 RECT layout, storing the four edges instead of a width and height. X, Y and Location
    ''' move the whole rectangle and keep its size, while Left, Top, Right and Bottom move a single
    ''' edge.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Private Structure apiRECT
        Private _Left As Integer, _Top As Integer, _Right As Integer, _Bottom As Integer
        Public Sub New(ByVal Rectangle As Rectangle)
            Me.New(Rectangle.Left, Rectangle.Top, Rectangle.Right, Rectangle.Bottom)
        End Sub
        Public Sub New(ByVal Left As Integer, ByVal Top As Integer, ByVal Right As Integer, ByVal Bottom As Integer)
            _Left = Left
            _Top = Top
            _Right = Right
            _Bottom = Bottom
        End Sub
        Public Property X() As Integer
            Get
                Return _Left
            End Get
            Set(ByVal Value As Integer)
                ' Right shifts by as much as Left so the width stays the same. With Left 10, Right
                ' 50 and X set to 30, Right becomes 50 - 10 + 30 = 70, and the width stays 40.
                _Right = _Right - _Left + Value
                _Left = Value
            End Set
        End Property
        Public Property Y() As Integer
            Get
                Return _Top
            End Get
            Set(ByVal Value As Integer)
                ' Bottom shifts with Top so the height is kept.
                _Bottom = _Bottom - _Top + Value
                _Top = Value
            End Set
        End Property
        Public Property Left() As Integer
            Get
                Return _Left
            End Get
            Set(ByVal Value As Integer)
                _Left = Value
            End Set
        End Property
        Public Property Top() As Integer
            Get
                Return _Top
            End Get
            Set(ByVal Value As Integer)
                _Top = Value
            End Set
        End Property
        Public Property Right() As Integer
            Get
                Return _Right
            End Get
            Set(ByVal Value As Integer)
                _Right = Value
            End Set
        End Property
        Public Property Bottom() As Integer
            Get
                Return _Bottom
            End Get
            Set(ByVal Value As Integer)
                _Bottom = Value
            End Set
        End Property
        Public Property Height() As Integer
            Get
                Return _Bottom - _Top
            End Get
            Set(ByVal Value As Integer)
                ' Moves Bottom and keeps Top fixed.
                _Bottom = Value + _Top
            End Set
        End Property
        Public Property Width() As Integer
            Get
                Return _Right - _Left
            End Get
            Set(ByVal Value As Integer)
                _Right = Value + _Left
            End Set
        End Property
        Public Property Location() As Drawing.Point
            Get
                Return New Drawing.Point(Left, Top)
            End Get
            Set(ByVal Value As Drawing.Point)
                ' Right and Bottom are recomputed first because they need the old Left and Top.
                _Right = _Right - _Left + Value.X
                _Bottom = _Bottom - _Top + Value.Y
                _Left = Value.X
                _Top = Value.Y
            End Set
        End Property
        Public Property Size() As Drawing.Size
            Get
                Return New Drawing.Size(Width, Height)
            End Get
            Set(ByVal Value As Drawing.Size)
                ' Keeps the origin and moves only the right and bottom edges.
                _Right = Value.Width + _Left
                _Bottom = Value.Height + _Top
            End Set
        End Property
        ''' <summary>
        ''' Turns edges into a size. Edges 10, 20, 50, 80 become Rectangle(10, 20, 40, 60).
        ''' </summary>
        Public Overloads Shared Widening Operator CType(ByVal Rectangle As apiRECT) As Rectangle
            Return New Rectangle(Rectangle.Left, Rectangle.Top, Rectangle.Width, Rectangle.Height)
        End Operator
        Public Overloads Shared Widening Operator CType(ByVal Rectangle As Rectangle) As apiRECT
            Return New apiRECT(Rectangle.Left, Rectangle.Top, Rectangle.Right, Rectangle.Bottom)
        End Operator
        ''' <summary>
        ''' Equality compares all four edges through Equals.
        ''' </summary>
        Public Overloads Shared Operator =(ByVal Rectangle1 As apiRECT, ByVal Rectangle2 As apiRECT) As Boolean
            Return Rectangle1.Equals(Rectangle2)
        End Operator
        Public Overloads Shared Operator <>(ByVal Rectangle1 As apiRECT, ByVal Rectangle2 As apiRECT) As Boolean
            Return Not Rectangle1.Equals(Rectangle2)
        End Operator
        Public Overrides Function ToString() As String
            Return "{Left: " & _Left & "; top: " & _Top & "; Right: " & _Right & "; Bottom: " & _Bottom & "}"
        End Function
        Public Overloads Function Equals(ByVal Rectangle As apiRECT) As Boolean
            Return Rectangle.Left = _Left AndAlso Rectangle.Top = _Top AndAlso Rectangle.Right = _Right AndAlso Rectangle.Bottom = _Bottom
        End Function
        ''' <summary>
        ''' A Rectangle argument is converted first, so an apiRECT equals a Rectangle with the same
        ''' edges. Any other type gives False.
        ''' </summary>
        Public Overrides Function Equals(ByVal [Object] As Object) As Boolean
            If TypeOf [Object] Is apiRECT Then
                Return Equals(DirectCast([Object], apiRECT))
            ElseIf TypeOf [Object] Is Rectangle Then
                Return Equals(New apiRECT(DirectCast([Object], Rectangle)))
            End If

            Return False
        End Function
    End Structure
#End Region

#End Region
#Region "translate_direct_messages"
    ''' <summary>
    ''' Makes the control paint only in WM_PAINT, with no framework double buffer. The WndProc
    ''' bitmap copy depends on there being no erase and no extra buffer.
    ''' </summary>
    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        SetStyle(ControlStyles.Selectable, True) : SetStyle(ControlStyles.ContainerControl, False)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.OptimizedDoubleBuffer, False)
    End Sub
    Public Sub EndInit() Implements ISupportInitialize.EndInit
    End Sub
    ''' <summary>
    ''' Runs on both Resize and VisibleChanged, but only when the control is visible, non-empty,
    ''' parented and not in design mode. A size change disposes the shared bitmap and clears both
    ''' references, so WM_PAINT falls back to the base handler until a new buffer is handed in.
    ''' query_redraw is raised every time the guard passes, including on becoming visible at the
    ''' same size, when both flags are False.
    ''' </summary>
    Private Sub fast_image_output_Resize(sender As Object, e As EventArgs) Handles Me.Resize, Me.VisibleChanged
        If Visible AndAlso Width > 0 AndAlso Height > 0 AndAlso Not DesignMode AndAlso Parent IsNot Nothing Then
            If old_size <> Size Then
                ' Locking on the bitmap serializes this disposal with any other code that locks
                ' the same object.
                If inner_bitmap IsNot Nothing Then SyncLock inner_bitmap : inner_bitmap.Dispose() : End SyncLock
                If inner_graphics IsNot Nothing Then inner_graphics.Dispose()
                inner_bitmap = Nothing : inner_graphics = Nothing
            End If
            RaiseEvent query_redraw(Me, old_size.Width <> Width, old_size.Height <> Height) : old_size = Size
        End If
    End Sub
#End Region

#Region "api"
    ''' <summary>
    ''' Win32 imports. WndProc uses BeginPaint, EndPaint and SetDIBitsToDevice, and
    ''' GetMessageExtraInfo is declared further down.
    ''' </summary>
    Private Declare Function BitBlt Lib "gdi32" (ByVal hDestDC As IntPtr, ByVal x As Int32, ByVal y As Int32, ByVal nWidth As Int32, ByVal nHeight As Int32, ByVal hSrcDC As IntPtr, ByVal xSrc As Int32, ByVal ySrc As Int32, ByVal dwRop As Int32) As Int32
    Private Declare Function GetClientRect Lib "user32" (ByVal hwnd As IntPtr, ByVal lpRect As apiRECT) As Int32
    Private Declare Function InvalidateRect Lib "user32" (ByVal hwnd As IntPtr, ByVal lpRect As apiRECT, ByVal bErase As Int32) As Int32
    Private Declare Function UpdateWindow Lib "user32" (ByVal hwnd As IntPtr) As Int32
    ''' <summary>
    ''' The PAINTSTRUCT is passed ByRef so BeginPaint fills it and EndPaint receives the same one.
    ''' </summary>
    Private Declare Function BeginPaint Lib "user32" (ByVal hwnd As IntPtr, ByRef lpPaint As PAINTSTRUCT) As IntPtr
    Private Declare Function EndPaint Lib "user32" (ByVal hwnd As IntPtr, ByRef lpPaint As PAINTSTRUCT) As IntPtr
    Private Declare Function FillRect Lib "user32" (ByVal hDC As IntPtr, ByRef lprc As apiRECT, ByVal hbr As IntPtr) As Int32
    Private Declare Function CreatePatternBrush Lib "gdi32" (ByVal hbmp As IntPtr) As IntPtr
    Private Declare Function AlphaBlend Lib "gdi32.dll" Alias "GdiAlphaBlend" (ByVal hdcDest As IntPtr, ByVal nXOriginDest As Int32, ByVal nYOriginDest As Int32, ByVal nWidthDest As Int32, ByVal nHeightDest As Int32, ByVal hdcSrc As IntPtr, ByVal nXOriginSrc As Int32, ByVal nYOriginSrc As Int32, ByVal nWidthSrc As Int32, ByVal nHeightSrc As Int32, ByVal blendFunction As BLENDFUNCTION) As Boolean
    Private Declare Function CreateSolidBrush Lib "gdi32" (ByVal crColor As Int32) As IntPtr
    Private Declare Function DeleteObject Lib "gdi32" (ByVal hObject As IntPtr) As Int32
    Private Declare Function GetDC Lib "user32" (ByVal hwnd As IntPtr) As IntPtr
    Private Declare Function ReleaseDC Lib "user32" (ByVal hwnd As IntPtr, ByVal hdc As IntPtr) As Int32
    Private Declare Function GetWindowDC Lib "user32" (ByVal hwnd As IntPtr) As IntPtr
    Private Declare Function CreateCompatibleDC Lib "gdi32.dll" (ByVal hRefDC As IntPtr) As IntPtr
    Private Declare Function SelectObject Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal hObject As IntPtr) As IntPtr
    Private Declare Function GetObject Lib "gdi32.dll" (ByVal hgdiobj As IntPtr, ByVal cbBuffer As Int32, ByRef lpvObject As IntPtr) As Int32
    Private Declare Function DeleteDC Lib "gdi32" (ByVal hDC As Int32) As Int32
    Private Declare Function CreateDIBitmap Lib "gdi32" (ByVal hdc As IntPtr, ByRef lpbmih As BitmapInfoHeader, ByVal fdwInit As UInt32, ByVal lpbInit() As Byte, ByRef lpbmi As BitmapInfo, ByVal fuUsage As UInt32) As IntPtr
    Private Declare Function SetDIBitsToDevice Lib "gdi32" (ByVal hdc As IntPtr, ByVal x As Int32, ByVal y As Int32, ByVal destWidth As Int32, ByVal destHeight As Int32, ByVal SrcX As Int32, ByVal SrcY As Int32, ByVal Scan As Int32, ByVal NumScans As Int32, ByVal Bits As IntPtr, ByRef BitsInfo As BitmapInfo, ByVal wUsage As UInt32) As Int32
    Private Declare Function CreateDIBSection Lib "gdi32" (ByVal hdc As IntPtr, ByRef pBitmapInfo As BitmapInfo, ByVal iUsage As Int32, ByVal ppvBits As IntPtr, ByVal hSection As Int32, ByVal dwOffset As Int32) As IntPtr
    Private Declare Function CreateSolidBrush Lib "gdi32" (ByVal crColor As UInt32) As IntPtr

    ''' <summary>
    ''' Header followed by a one-entry color table marshaled inline, which gives the fixed part of
    ''' the native BITMAPINFO layout.
    ''' </summary>
    Friend Structure BitmapInfo
        Public bmiHeader As BitmapInfoHeader
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)> Public bmiColors As RGBQuad()
    End Structure
    ''' <summary>
    ''' Fields in BITMAPINFOHEADER order. WndProc fills only size, width, height, planes, bit count
    ''' and compression, and leaves the rest zero.
    ''' </summary>
    Friend Structure BitmapInfoHeader
        Public biSize As Int32
        Public biWidth As Int32
        Public biHeight As Int32
        Public biPlanes As Int16
        Public biBitCount As Int16
        Public biCompression As Int32
        Public biSizeImage As Int32
        Public biXPelsPerMeter As Int32
        Public biYPelsPerMeter As Int32
        Public biClrUsed As Int32
        Public biClrImportant As Int32
    End Structure
    ''' <summary>
    ''' Pack 4 plus the inline 32-byte reserved block give the native PAINTSTRUCT size that
    ''' BeginPaint writes into.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)> Private Structure PAINTSTRUCT
        Public hdc As IntPtr
        Public fErase As Int32
        Public rcPaint As apiRECT
        Public fRestore As Int32
        Public fIncUpdate As Int32
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Public rgbReserved As Byte()
    End Structure
    Friend Structure RGBQuad
        Public rgbBlue As Byte
        Public rgbGreen As Byte
        Public rgbRed As Byte
        Public rgbReserved As Byte
    End Structure
#Region "touch_gest"
    ''' <summary>
    ''' Named flag bits for replies to the tablet system-gesture query.
    ''' </summary>
    Private Enum WTQ_result As UInt32
        TABLET_DISABLE_PRESSANDHOLD = &H1UI
        TABLET_DISABLE_PENTAPFEEDBACK = &H8UI
        TABLET_DISABLE_PENBARRELFEEDBACK = &H10UI
        TABLET_DISABLE_TOUCHUIFORCEON = &H100UI
        TABLET_DISABLE_TOUCHUIFORCEOFF = &H200UI
        TABLET_DISABLE_TOUCHSWITCH = &H8000UI
        TABLET_DISABLE_FLICKS = &H10000UI
        TABLET_ENABLE_FLICKSONCONTEXT = &H20000UI
        TABLET_ENABLE_FLICKLEARNINGMODE = &H40000UI
        TABLET_DISABLE_SMOOTHSCROLLING = &H80000UI
        TABLET_DISABLE_FLICKFALLBACKKEYS = &H100000UI
        TABLET_ENABLE_MULTITOUCHDATA = &H1000000UI
    End Enum
    ''' <summary>
    ''' Returns the extra value attached to the last message this thread retrieved from its queue;
    ''' WndProc reads it while handling mouse messages.
    ''' </summary>
    Private Declare Function GetMessageExtraInfo Lib "user32.dll" () As UIntPtr
    Private Enum FEEDBACK_TYPE
        FEEDBACK_TOUCH_CONTACTVISUALIZATION = 1
        FEEDBACK_PEN_BARRELVISUALIZATION = 2
        FEEDBACK_PEN_TAP = 3
        FEEDBACK_PEN_DOUBLETAP = 4
        FEEDBACK_PEN_PRESSANDHOLD = 5
        FEEDBACK_PEN_RIGHTTAP = 6
        FEEDBACK_TOUCH_TAP = 7
        FEEDBACK_TOUCH_DOUBLETAP = 8
        FEEDBACK_TOUCH_PRESSANDHOLD = 9
        FEEDBACK_TOUCH_RIGHTTAP = 10
        FEEDBACK_GESTURE_PRESSANDTAP = 11
        FEEDBACK_MAX = -1
    End Enum
    Private Declare Function GetWindowFeedbackSetting Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal feedback As FEEDBACK_TYPE, ByVal dwFlags As Integer, ByVal size As UInt32, <MarshalAs(UnmanagedType.Bool)> ByVal config As IntPtr) As Boolean
    Private Declare Function SetWindowFeedbackSetting Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal feedback As FEEDBACK_TYPE, ByVal dwFlags As Integer, ByVal size As UInt32, ByVal config As IntPtr) As Boolean
#End Region
#End Region
    ''' <summary>
    ''' Borderless, taskbar-less window created at fixed bounds. It paints its own 32-bit bitmap the
    ''' same way as the outer control and passes input to the control given as translate_input_to.
    ''' Its paint event gives listeners the bitmap and Graphics just before each copy to the screen.
    ''' </summary>
    Public Class form : Inherits Windows.Forms.Form
#Region "inner_from_render"
        Public Event paint(sender As form, surface As Bitmap, graphics As Graphics)
        ''' <summary>
        ''' Returns the current instance, which renew_inner replaces on every size change, so it
        ''' should not be kept across resizes.
        ''' </summary>
        Public ReadOnly Property surface As Bitmap
            Get
                Return inner_bitmap
            End Get
        End Property
        Public ReadOnly Property graphics As Graphics
            Get
                Return inner_graphics
            End Get
        End Property
        ''' <summary>
        ''' These are the form's own fields, separate from the outer control's fields with the same
        ''' names.
        ''' </summary>
        Private inner_bitmap As Bitmap, inner_graphics As Graphics
#End Region
        ''' <summary>
        ''' Layout read from lParam and written back to it during window position messages.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> Private Structure WINDOWPOS
            Dim hwnd As IntPtr, hwndInsertAfter As IntPtr
            Dim x As Int32, y As Int32, cx As Int32, cy As Int32, flags As UInt32
        End Structure
        Private Enum WM_MOUSE_MK As UInt32
            ''' <summary>
            ''' The left mouse button is down.
            ''' </summary>
            MK_LBUTTON = &H1
            ''' <summary>
            ''' The right mouse button is down.
            ''' </summary>
            MK_RBUTTON = &H2
            ''' <summary>
            ''' The SHIFT key is down.
            ''' </summary>
            MK_SHIFT = &H4
            ''' <summary>
            ''' The CTRL key is down.
            ''' </summary>
            MK_CONTROL = &H8
            ''' <summary>
            ''' The middle mouse button is down.
            ''' </summary>
            MK_MBUTTON = &H10
            ''' <summary>
            ''' The first X button is down.
            ''' </summary>
            MK_XBUTTON1 = &H20
            ''' <summary>
            ''' The second X button is down.
            ''' </summary>
            MK_XBUTTON2 = &H40
        End Enum
        ''' <summary>
        ''' Takes bits 16 to 31 as a signed 16-bit delta. On a little-endian machine these are bytes
        ''' 2 and 3, so &amp;H00780000 gives 120 and &amp;HFF880000 gives -120.
        ''' </summary>
        Private Shared Function GET_WHEEL_DELTA_WPARAM(ByVal wParam As IntPtr) As Integer
            Dim i As Short = 0
            Dim b() As Byte = BitConverter.GetBytes(wParam.ToInt64)
            If BitConverter.IsLittleEndian Then
                i = BitConverter.ToInt16(b, 2)
            Else
                i = BitConverter.ToInt16(b, 0)
            End If
            Return i
        End Function
        ''' <summary>
        ''' Reads x and y as signed 16-bit values, so points left of or above the origin come out
        ''' negative. On little-endian, &amp;H00C8FFF6 gives x -10 and y 200.
        ''' </summary>
        Private Shared Function GET_XY_LPARAM(ByVal lParam As IntPtr) As Point
            Dim pt As New Point
            Dim b() As Byte = BitConverter.GetBytes(lParam.ToInt64)
            If BitConverter.IsLittleEndian Then
                pt.X = BitConverter.ToInt16(b, 0)
                pt.Y = BitConverter.ToInt16(b, 2)
            Else
                pt.X = BitConverter.ToInt16(b, 2)
                pt.Y = BitConverter.ToInt16(b, 0)
            End If
            Return pt
        End Function
        ''' <summary>
        ''' Puts x and y back through insert_bytes at the offsets that GET_XY_LPARAM reads, and
        ''' keeps the other bytes of lParam. Picks 64- or 32-bit conversion by IntPtr.Size. CShort
        ''' throws OverflowException for coordinates outside -32768 to 32767.
        ''' </summary>
        Private Shared Sub SET_XY_LPARAM(ByRef lParam As IntPtr, ByVal pt As Point)
            Dim b As Byte()
            If IntPtr.Size = 8 Then
                b = BitConverter.GetBytes(lParam.ToInt64)
                If BitConverter.IsLittleEndian Then
                    insert_bytes(CShort(pt.X), b, 0)
                    insert_bytes(CShort(pt.Y), b, 2)
                Else
                    insert_bytes(CShort(pt.X), b, 2)
                    insert_bytes(CShort(pt.Y), b, 0)
                End If
                lParam = New IntPtr(BitConverter.ToInt64(b, 0))
            Else
                b = BitConverter.GetBytes(lParam.ToInt32)
                If BitConverter.IsLittleEndian Then
                    insert_bytes(CShort(pt.X), b, 0)
                    insert_bytes(CShort(pt.Y), b, 2)
                Else
                    insert_bytes(CShort(pt.X), b, 2)
                    insert_bytes(CShort(pt.Y), b, 0)
                End If
                lParam = New IntPtr(BitConverter.ToInt32(b, 0))
            End If
        End Sub
        Private Declare Sub ReleaseCapture Lib "user32" ()
        ''' <summary>
        ''' Stores the requested bounds for the WINDOWPOS rewrite in WndProc and keeps the input
        ''' receiver, then requests Maximized. A maximize that both moves and sizes the window is
        ''' redirected to init_bounds by that rewrite.
        ''' </summary>
        Public Sub New(translate_input_to As Control, bounds As Rectangle)
            MyBase.New() : SetStyle(ControlStyles.Selectable, False) : SetStyle(ControlStyles.ContainerControl, False) : SetStyle(ControlStyles.UserPaint, True)
            SetStyle(ControlStyles.AllPaintingInWmPaint, True) : SetStyle(ControlStyles.OptimizedDoubleBuffer, False)
            SetStyle(ControlStyles.FixedWidth Or ControlStyles.FixedHeight, True) : SetStyle(ControlStyles.UserMouse, True)
            StartPosition = FormStartPosition.Manual : FormBorderStyle = Windows.Forms.FormBorderStyle.None
            ShowInTaskbar = False
            init_bounds = bounds : reciver = translate_input_to : Me.Bounds = bounds : Me.WindowState = FormWindowState.Maximized

            If reciver IsNot Nothing Then
                ' Copies the icon of the receiver's form, and mirrors the receiver's cursor now
                ' and on every later CursorChanged.
                Dim q As Windows.Forms.Form = reciver.FindForm() : Me.Icon = q.Icon
                AddHandler reciver.CursorChanged, Sub() Me.Cursor = reciver.Cursor
                Me.Cursor = reciver.Cursor
            End If

        End Sub
        Private init_bounds As Rectangle, reciver As Control
        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            ' The bitmap is rebuilt before the base call so SizeChanged handlers already see the
            ' new surface.
            renew_inner()
            MyBase.OnSizeChanged(e)
        End Sub
        Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
            Select Case True
                ' As a nested type, form can call the receiver's protected On methods directly.
                ' When the receiver is a fast_image_output, this form's own base handler and
                ' events are skipped.
                Case reciver IsNot Nothing AndAlso TypeOf reciver Is fast_image_output : DirectCast(reciver, fast_image_output).OnMouseCaptureChanged(e)
                Case Else : MyBase.OnMouseCaptureChanged(e)
            End Select
        End Sub
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            Select Case True
                ' The location is moved into the receiver's client coordinates before a new event
                ' args object is built for it.
                Case reciver IsNot Nothing AndAlso TypeOf reciver Is fast_image_output : Dim loc As Point = e.Location : change_location(loc) : DirectCast(reciver, fast_image_output).OnMouseDown(New MouseEventArgs(e.Button, e.Clicks, loc.X, loc.Y, e.Delta))
                Case Else : MyBase.OnMouseDown(e)
            End Select
        End Sub
        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            Select Case True
                Case reciver IsNot Nothing AndAlso TypeOf reciver Is fast_image_output : Dim loc As Point = e.Location : change_location(loc) : DirectCast(reciver, fast_image_output).OnMouseMove(New MouseEventArgs(e.Button, e.Clicks, loc.X, loc.Y, e.Delta))
                Case Else : MyBase.OnMouseMove(e)
            End Select
        End Sub
        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            Select Case True
                Case reciver IsNot Nothing AndAlso TypeOf reciver Is fast_image_output : Dim loc As Point = e.Location : change_location(loc) : DirectCast(reciver, fast_image_output).OnMouseUp(New MouseEventArgs(e.Button, e.Clicks, loc.X, loc.Y, e.Delta))
                Case Else : MyBase.OnMouseUp(e)
            End Select
        End Sub
        ''' <summary>
        ''' Disposes the Graphics before its bitmap, then allocates a 32-bit bitmap of the client
        ''' size. A zero client width or height makes the Bitmap constructor throw
        ''' ArgumentException.
        ''' </summary>
        Private Sub renew_inner()
            If inner_graphics IsNot Nothing Then inner_graphics.Dispose() : inner_graphics = Nothing
            If inner_bitmap IsNot Nothing Then inner_bitmap.Dispose() : inner_bitmap = Nothing
            inner_bitmap = New Bitmap(ClientSize.Width, ClientSize.Height, PixelFormat.Format32bppRgb)
            inner_graphics = Graphics.FromImage(inner_bitmap)
        End Sub
        Protected Overrides Sub WndProc(ByRef m As Message)
            Select Case m.Msg
                Case WM_ERASEBKGND
                    m.Result = New IntPtr(-1)
                    Return
                Case WM_PAINT
                    ' Raised on every WM_PAINT before the copy, so listeners draw into the bitmap
                    ' that is then shown; the arguments are whatever the inner fields hold at that
                    ' moment.
                    RaiseEvent paint(Me, inner_bitmap, inner_graphics)

                    If _gfx.can_use(inner_bitmap) Then
                        Dim bitmap = common.get_native_data(inner_bitmap), hWnd = m.HWnd, pixel_format_size = Image.GetPixelFormatSize(inner_bitmap.PixelFormat)
                        Dim ps As New PAINTSTRUCT : Dim hDevContext As IntPtr = BeginPaint(hWnd, ps)
                        Dim bmpInf As New BitmapInfo : bmpInf.bmiHeader = New BitmapInfoHeader
                        With bmpInf.bmiHeader
                            .biSize = Len(bmpInf)
                            .biBitCount = pixel_format_size
                            .biCompression = 0
                            .biHeight = -bitmap.Height
                            .biPlanes = 1
                            .biWidth = bitmap.Width
                            SetDIBitsToDevice(hDevContext, 0, 0, Me.Width, Me.Height, 0, 0, 0, bitmap.Height, bitmap.Scan0, bmpInf, 0)
                        End With
                        EndPaint(hWnd, ps)
                    Else
                        MyBase.WndProc(m)
                    End If

                ' Messages 256 to 264 go to the receiver's handle through send_message, and its
                ' result is returned. This form's base handler never sees them, and without a
                ' receiver handle they are dropped with the default result.
                Case 256 To 264
                    If reciver IsNot Nothing AndAlso reciver.IsHandleCreated Then m.Result = send_message(reciver.Handle, m.Msg, m.WParam, m.LParam)
                Case WM_WINDOWPOSCHANGING, WM_WINDOWPOSCHANGED
                    Dim wp = m.GetLParam(GetType(WINDOWPOS))
                    Dim rp = If(wp IsNot Nothing, DirectCast(wp, WINDOWPOS), New WINDOWPOS)
                    ' When neither of the two low flag bits is set, the change both moves and
                    ' sizes the window, and init_bounds is written back into the message before
                    ' the base handler runs. For example, a request for 0,0,1920,1080 with
                    ' init_bounds 100,100,640,480 becomes 100,100,640,480.
                    If (rp.flags And (2 Or 1)) = 0 Then
                        With init_bounds
                            rp.cx = .Width() : rp.x = .X() : rp.cy = .Height() : rp.y = .Y()
                            Runtime.InteropServices.Marshal.StructureToPtr(rp, m.LParam, False)

                        End With
                    End If

                    MyBase.WndProc(m)
                Case Else
                    MyBase.WndProc(m)
            End Select


        End Sub
        ''' <summary>
        ''' Subtracts the screen offset between the receiver's client origin and this form's. With
        ''' the receiver client at screen 200,150 and this form's at 0,0, the point 250,170 becomes
        ''' 50,20. Callers check that reciver is not Nothing before calling.
        ''' </summary>
        Private Sub change_location(ByRef pt As Point)
            Dim zone As Rectangle = reciver.RectangleToScreen(reciver.ClientRectangle), this_zone As Rectangle = Me.RectangleToScreen(Me.ClientRectangle)
            pt.X -= zone.X - this_zone.X : pt.Y -= zone.Y - this_zone.Y
        End Sub
    End Class

End Class
