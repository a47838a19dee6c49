Namespace gesture
    ''' <summary>
    ''' Decodes the user32 gesture, touch and pointer messages for fast_image_output. Every decoder
    ''' returns True only when the callback took the input; the message then counts as handled and
    ''' its native handle is closed here. Otherwise the caller passes the message on, and the default
    ''' handling frees it.
    ''' </summary>
    Public Class gesture
        Public Const WM_GESTURE As Integer = &H119
        Public Const WM_GESTURENOTIFY As Integer = &H11A
        Public Const WM_TOUCH As Integer = &H240
        Private Const WM_POINTERUPDATE As Integer = &H245, WM_POINTERDOWN As Integer = &H246, WM_POINTERUP As Integer = &H247

        ''' <summary>
        ''' decode_gesture casts the raw GESTUREINFO.dwID straight into this enum and compares it
        ''' with begin and end, so these numbers must stay equal to the ones that arrive in dwID.
        ''' </summary>
        Public Enum gesture_id As Integer
            begin = 1
            [end] = 2
            zoom = 3
            pan = 4
            rotate = 5
            two_finger_tap = 6
            press_and_tap = 7
        End Enum

        <Flags()>
        Public Enum gesture_flags As Integer
            begin = 1
            inertia = 2
            [end] = 4
        End Enum

        ''' <summary>
        ''' touch_decode tests down and up as bits of TOUCHINPUT.dwFlags, so these values double as
        ''' masks; move is never tested and is only the fallback when neither bit is set.
        ''' </summary>
        Public Enum touch_state As Integer
            move = 1
            down = 2
            up = 4
        End Enum

        ''' <summary>
        ''' One decoded gesture. location is in screen pixels until the receiver moves it into its
        ''' client area. For zoom, distance is the span between the two fingers; for pan it is the
        ''' same span with two fingers and 0 with one.
        ''' </summary>
        Public Class native_gest
            Public id As gesture_id
            Public flags As gesture_flags
            Public location As Point
            Public arguments As Long
            ''' <summary>
            ''' The low 32 bits of arguments: for example, arguments = &amp;H1000000C8 masks to
            ''' &amp;HC8 and gives 200, and the high half is dropped.
            ''' </summary>
            Public ReadOnly Property distance As Integer
                Get
                    Return CInt(arguments And &HFFFFFFFFL)
                End Get
            End Property
        End Class

        ''' <summary>
        ''' One contact. bounds is the contact area; without one it is the single pixel at location.
        ''' </summary>
        Public Class touch_point
            ''' <summary>
            ''' From touch_decode this is TOUCHINPUT.dwID; from pointer_touch_decode it is the
            ''' pointer id taken from the low word of wParam.
            ''' </summary>
            Public id As Integer
            Public state As touch_state
            Public location As Point
            Public bounds As Rectangle
        End Class

        Public Class touch_event_info
            ''' <summary>
            ''' touch_decode adds one entry per contact in the order the system returned them;
            ''' pointer_touch_decode always adds exactly one.
            ''' </summary>
            Public ReadOnly points As New List(Of touch_point)
        End Class

#Region "user32"
        ''' <summary>
        ''' These layouts are filled by user32 and their Marshal.SizeOf is passed as cbSize, so
        ''' field order and types must keep matching the native structures.
        ''' </summary>
        <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
        Private Structure GESTURECONFIG
            Public dwID As Integer
            Public dwWant As Integer
            Public dwBlock As Integer
        End Structure

        <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
        Private Structure GESTUREINFO
            Public cbSize As Integer
            Public dwFlags As Integer
            Public dwID As Integer
            Public hwndTarget As IntPtr
            ''' <summary>
            ''' Two 16-bit coordinates, widened to Integer when decode_gesture builds the Point.
            ''' </summary>
            Public ptsLocation_x As Short
            Public ptsLocation_y As Short
            Public dwInstanceID As Integer
            Public dwSequenceID As Integer
            Public ullArguments As Long
            Public cbExtraArgs As Integer
        End Structure

        <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
        Private Structure TOUCHINPUT
            Public x As Integer
            Public y As Integer
            ''' <summary>
            ''' The IntPtr fields make the size differ between 32-bit and 64-bit processes, which is
            ''' why touch_decode computes the size with Marshal.SizeOf at run time.
            ''' </summary>
            Public hSource As IntPtr
            Public dwID As Integer
            Public dwFlags As Integer
            Public dwMask As Integer
            Public dwTime As Integer
            Public dwExtraInfo As IntPtr
            Public cxContact As Integer
            Public cyContact As Integer
        End Structure

        <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
        Private Structure POINTER_INFO
            Public pointerType As Integer
            Public pointerId As Integer
            Public frameId As Integer
            Public pointerFlags As Integer
            Public sourceDevice As IntPtr
            Public hwndTarget As IntPtr
            ''' <summary>
            ''' Used as the contact location as is, in whole pixels, unlike TOUCHINPUT, whose x and
            ''' y are divided by 100.
            ''' </summary>
            Public ptPixelLocation As Point
            Public ptHimetricLocation As Point
            Public ptPixelLocationRaw As Point
            Public ptHimetricLocationRaw As Point
            Public dwTime As Integer
            Public historyCount As Integer
            Public InputData As Integer
            Public dwKeyStates As Integer
            Public PerformanceCount As Long
            Public ButtonChangeType As Integer
        End Structure

        <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
        Private Structure POINTER_TOUCH_INFO
            Public pointerInfo As POINTER_INFO
            Public touchFlags As Integer
            Public touchMask As Integer
            Public rcContact_left, rcContact_top, rcContact_right, rcContact_bottom As Integer
            Public rcContactRaw_left, rcContactRaw_top, rcContactRaw_right, rcContactRaw_bottom As Integer
            Public orientation As Integer
            Public pressure As Integer
        End Structure

        ''' <summary>
        ''' TOUCHINPUTMASKF_CONTACTAREA is tested against TOUCHINPUT.dwMask and
        ''' TOUCH_MASK_CONTACTAREA against POINTER_TOUCH_INFO.touchMask; they have different values
        ''' and must not be swapped.
        ''' </summary>
        Private Const GC_ALLGESTURES As Integer = 1
        Private Const TOUCHINPUTMASKF_CONTACTAREA As Integer = 4
        Private Const PT_TOUCH As Integer = 2
        Private Const TOUCH_MASK_CONTACTAREA As Integer = 1

        ''' <summary>
        ''' RegisterTouchWindow and UnregisterTouchWindow are public so the owning window can opt in
        ''' to WM_TOUCH; nothing in this class calls them.
        ''' </summary>
        <Runtime.InteropServices.DllImport("user32.dll")>
        Public Shared Function RegisterTouchWindow(hWnd As IntPtr, ulFlags As UInteger) As <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.Bool)> Boolean
        End Function
        <Runtime.InteropServices.DllImport("user32.dll")>
        Public Shared Function UnregisterTouchWindow(hWnd As IntPtr) As <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.Bool)> Boolean
        End Function
        <Runtime.InteropServices.DllImport("user32.dll")>
        Private Shared Function SetGestureConfig(hWnd As IntPtr, dwReserved As Integer, cIDs As Integer, <Runtime.InteropServices.In()> pGestureConfig() As GESTURECONFIG, cbSize As Integer) As <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.Bool)> Boolean
        End Function
        <Runtime.InteropServices.DllImport("user32.dll")>
        Private Shared Function GetGestureInfo(hGestureInfo As IntPtr, ByRef pGestureInfo As GESTUREINFO) As <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.Bool)> Boolean
        End Function
        <Runtime.InteropServices.DllImport("user32.dll")>
        Private Shared Function CloseGestureInfoHandle(hGestureInfo As IntPtr) As <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.Bool)> Boolean
        End Function
        <Runtime.InteropServices.DllImport("user32.dll")>
        Private Shared Function GetTouchInputInfo(hTouchInput As IntPtr, cInputs As Integer, <Runtime.InteropServices.Out()> pInputs() As TOUCHINPUT, cbSize As Integer) As <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.Bool)> Boolean
        End Function
        <Runtime.InteropServices.DllImport("user32.dll")>
        Private Shared Function CloseTouchInputHandle(hTouchInput As IntPtr) As <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.Bool)> Boolean
        End Function
        <Runtime.InteropServices.DllImport("user32.dll")>
        Private Shared Function GetPointerType(pointerId As Integer, ByRef pointerType As Integer) As <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.Bool)> Boolean
        End Function
        <Runtime.InteropServices.DllImport("user32.dll")>
        Private Shared Function GetPointerTouchInfo(pointerId As Integer, ByRef touchInfo As POINTER_TOUCH_INFO) As <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.Bool)> Boolean
        End Function
#End Region

        ''' <summary>
        ''' Asks for every gesture on the window that sent WM_GESTURENOTIFY.
        ''' </summary>
        Public Shared Sub register_gesture(ByRef m As Message)
            ' A single entry, so cIDs is 1; dwID 0 with GC_ALLGESTURES wants every gesture, and
            ' dwBlock 0 blocks none.
            Dim config() As GESTURECONFIG = {New GESTURECONFIG With {.dwID = 0, .dwWant = GC_ALLGESTURES, .dwBlock = 0}}
            SetGestureConfig(m.HWnd, 0, 1, config, Runtime.InteropServices.Marshal.SizeOf(GetType(GESTURECONFIG)))
        End Sub

        ''' <summary>
        ''' Begin and end notices are left to the default handling, as the system requires.
        ''' </summary>
        Public Shared Function decode_gesture(ByRef m As Message, proc As Func(Of native_gest, Boolean)) As Boolean
            ' cbSize must be filled before the call, because GetGestureInfo reads it to learn how
            ' large the receiving structure is.
            Dim gi As New GESTUREINFO With {.cbSize = Runtime.InteropServices.Marshal.SizeOf(GetType(GESTUREINFO))}
            ' A failed read returns False without closing the handle, so the message goes on to
            ' the default handling.
            If Not GetGestureInfo(m.LParam, gi) Then Return False
            If gi.dwID = gesture_id.begin OrElse gi.dwID = gesture_id.end Then Return False
            ' Everything proc needs is copied out of GESTUREINFO first, so proc never touches the
            ' native handle.
            Dim g As New native_gest With {.id = CType(gi.dwID, gesture_id),
                                           .flags = CType(gi.dwFlags, gesture_flags),
                                           .location = New Point(gi.ptsLocation_x, gi.ptsLocation_y),
                                           .arguments = gi.ullArguments}
            If proc(g) Then
                CloseGestureInfoHandle(m.LParam)
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' WM_TOUCH carries the number of contacts in the low word of wParam and their positions in
        ''' hundredths of a screen pixel. Other messages are not touch input and are refused.
        ''' </summary>
        Public Shared Function touch_decode(ByRef m As Message, proc As Func(Of touch_event_info, Boolean)) As Boolean
            If m.Msg <> WM_TOUCH Then Return False
            ' Only the low word counts; for example, wParam = &H10003 gives 3 contacts.
            Dim count As Integer = CInt(m.WParam.ToInt64 And &HFFFF)
            ' Stops early so GetTouchInputInfo is never asked for zero inputs and proc never gets
            ' an empty point list.
            If count = 0 Then Return False
            ' An upper bound of count - 1 gives exactly count elements, which matches cInputs in
            ' the call below.
            Dim inputs(count - 1) As TOUCHINPUT
            If Not GetTouchInputInfo(m.LParam, count, inputs, Runtime.InteropServices.Marshal.SizeOf(GetType(TOUCHINPUT))) Then Return False
            Dim info As New touch_event_info
            For Each ti In inputs
                Dim p As New touch_point With {.id = ti.dwID,
                                               .location = New Point(ti.x \ 100, ti.y \ 100)}
                ' down is tested before up, so a contact with both bits set counts as down.
                If (ti.dwFlags And touch_state.down) <> 0 Then
                    p.state = touch_state.down
                ElseIf (ti.dwFlags And touch_state.up) <> 0 Then
                    p.state = touch_state.up
                Else
                    p.state = touch_state.move
                End If
                If (ti.dwMask And TOUCHINPUTMASKF_CONTACTAREA) <> 0 Then
                    ' The contact size is also in hundredths of a pixel, and the box is centred on
                    ' location; for example, cx = 2000, cy = 1000 at (300, 200) gives w = 20, h =
                    ' 10 and bounds (290, 195, 20, 10).
                    Dim w As Integer = ti.cxContact \ 100, h As Integer = ti.cyContact \ 100
                    p.bounds = New Rectangle(p.location.X - w \ 2, p.location.Y - h \ 2, w, h)
                Else
                    p.bounds = New Rectangle(p.location, New Size(1, 1))
                End If
                info.points.Add(p)
            Next
            ' The whole point list is built before proc sees it; the handle is closed only when
            ' proc accepts it.
            If proc(info) Then
                CloseTouchInputHandle(m.LParam)
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Pointer messages are taken only when the pointer is a finger; pen and mouse pointers go to
        ''' the default handling, which turns them into mouse messages.
        ''' </summary>
        Public Shared Function pointer_touch_decode(ByRef m As Message, proc As Func(Of touch_event_info, Boolean)) As Boolean
            ' The pointer id is the low word of wParam; for example, &H12345 gives &H2345.
            Dim pointer_id As Integer = CInt(m.WParam.ToInt64 And &HFFFF)
            Dim pointer_type As Integer
            ' OrElse stops at a failed GetPointerType, so pointer_type is compared only after a
            ' successful call; a failure and a non-finger pointer both return False.
            If Not GetPointerType(pointer_id, pointer_type) OrElse pointer_type <> PT_TOUCH Then Return False
            ' The structure starts zeroed and is filled ByRef by GetPointerTouchInfo.
            Dim ti As New POINTER_TOUCH_INFO
            If Not GetPointerTouchInfo(pointer_id, ti) Then Return False
            Dim p As New touch_point With {.id = pointer_id, .location = ti.pointerInfo.ptPixelLocation}
            ' The state comes from the message number, not from pointer flags; WM_POINTERUPDATE
            ' and any other message fall to move.
            Select Case m.Msg
                Case WM_POINTERDOWN : p.state = touch_state.down
                Case WM_POINTERUP : p.state = touch_state.up
                Case Else : p.state = touch_state.move
            End Select
            If (ti.touchMask And TOUCH_MASK_CONTACTAREA) <> 0 Then
                ' FromLTRB turns edges into a size; for example, left 10, top 20, right 40, bottom
                ' 50 gives the rectangle (10, 20, 30, 30).
                p.bounds = Rectangle.FromLTRB(ti.rcContact_left, ti.rcContact_top, ti.rcContact_right, ti.rcContact_bottom)
            Else
                p.bounds = New Rectangle(p.location, New Size(1, 1))
            End If
            Dim info As New touch_event_info
            info.points.Add(p)
            ' proc's answer is returned directly; this path has no handle to close, so True only
            ' marks the message as handled.
            Return proc(info)
        End Function
    End Class
End Namespace
