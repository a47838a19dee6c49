' Provides a docking panel with a painted header that the user can drag out into its own floating
' window and drop back onto an edge or the fill area of a container. Several Fill-docked panels in
' the same parent share one header, drawn as a tab strip. While the panel is docked, dragging the
' header past a threshold calls DoFormedOn to create a nested form window and DoMoveForm to hand
' the drag over to that window. The window's WndProc then calls myform_moves on every move, which
' picks a target container and dock side and shows a translucent preview. At the end of the move
' it calls myform_moves_stop, and that calls DoUnform to reinsert the panel. The shared instances
' list lets the shared methods suspend and resume layout of every panel together, and save or
' restore all positions as one string. Header images are cached in HeaderBitmap and TabsBitmap,
' keyed on size and highlight state.
Imports System.ComponentModel
Imports core.extensions
Imports core.extensions._control
Imports core.extensions._rectangle
Imports core.extensions._form
Imports viewer_core

Partial Public Class fly_panel
    Inherits Panel

    ''' <summary>
    ''' Registry of panels built outside design mode. The shared layout, position-string and
    ''' name-lookup methods walk it, and the tab strip uses its order as the tab order.
    ''' </summary>
    Public Shared instances As New List(Of fly_panel)

    ''' <summary>
    ''' Header height in every docked state. RenderHeader sizes its bitmap as this value plus the
    ''' top padding, so the bitmap also covers the padding strip above the Header control.
    ''' </summary>
    Public Const header_height_normal = 26
    ''' <summary>
    ''' Size used for the corner image slices, and the smallest width or height ShowFakeAtRC lets
    ''' the drop preview shrink to.
    ''' </summary>
    Public Const header_height_overwrite = 30
    ''' <summary>
    ''' Inset for child content, turned into MyBase.Padding by new_Padding according to Dock. The
    ''' Padding setter keeps it at zero or above.
    ''' </summary>
    Private mPadding As Integer = 4

    ''' <summary>
    ''' Separator in the shared position string, which alternates panel name and panel data: Name,
    ''' sep, data, sep, Name, sep, data, sep.
    ''' </summary>
    Private Const null_splitter As Char = vbNullChar
    ''' <summary>
    ''' Smallest width a Left/Right panel can be dragged to, and the width DoUnform leaves free for
    ''' the rest of the parent. MinWidth also returns it as its floor.
    ''' </summary>
    Private Const MinPanelWidth As Integer = 95
    ''' <summary>
    ''' Vertical counterpart of MinPanelWidth, used for Top/Bottom resizing, for DoUnform's clamp
    ''' and as MinHeight's floor.
    ''' </summary>
    Private Const MinPanelHeight As Integer = 63
    Private Const radius As Integer = 5
    ''' <summary>
    ''' Distance the mouse must travel with the left button held on the header before the panel
    ''' tears off. PointMaxDx measures it as the larger of the X and Y distances.
    ''' </summary>
    Private Const MouseSensitivity As Integer = 15
    Private Const PointOffset As Integer = 5

    ''' <summary>
    ''' The four source bitmaps are loaded before InitializeComponent and before any colour or
    ''' parent change. FlyPanel_ForeColorChanged copies them, so they must exist by the time that
    ''' handler can run.
    ''' </summary>
    Public Sub New()
        Dim resources As New System.ComponentModel.ComponentResourceManager(GetType(fly_panel))
        rounds_source = CType(resources.GetObject("rounds"), Bitmap)
        rounds2_source = CType(resources.GetObject("rounds2"), Bitmap)
        close_source = CType(resources.GetObject("close"), Bitmap)
        close2_source = CType(resources.GetObject("close_white"), Bitmap)
        InitializeComponent()
        ' User painting with double buffering, because the border and header are drawn in Paint
        ' handlers and would flicker otherwise.
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        ' Only runtime panels are registered. The list is recreated if it has been set to Nothing.
        If DesignMode = False Then
            If instances Is Nothing Then instances = New List(Of fly_panel)
            instances.Add(Me)
        End If
    End Sub

    ''' <summary>
    ''' Shadows the base Padding with a single integer. The real MyBase.Padding is computed from
    ''' this value and Dock in new_Padding.
    ''' </summary>
    <Description("Ширина отступа от края для дочерних элементов")> _
    <[ReadOnly](False)> _
    <DefaultValue(4)> _
    <DesignOnly(False)> _
    Public Shadows Property Padding As Integer
        Get
            Return mPadding
        End Get
        Set(ByVal value As Integer)
            ' Negative input is clamped, so -3 becomes 0. Any assignment re-applies the padding
            ' immediately.
            mPadding = Math.Max(value, 0)
            new_Padding()
        End Set
    End Property
    ''' <summary>
    ''' Floating panels get no padding because the window frame replaces it. Fill gets none, and
    ''' Bottom pads only the top edge, which faces the rest of the parent. Top pads the bottom edge,
    ''' Left/Right pad both sides, and None pads every side but the top. FlyPanel_MouseMove uses
    ''' these padded strips as its resize grab zones. For example, Dock Left with mPadding 4 shows
    ''' the SizeWE cursor when e.X &gt;= Width - 4.
    ''' </summary>
    Private Sub new_Padding()
        ' Suspending layout means the header height and padding changes trigger a single layout
        ' pass.
        SuspendLayout()
        If IsFormed Then
            MyBase.Padding = New Padding(0)
        Else
            Select Case Dock
                Case DockStyle.Fill
                    Header.Height = header_height_normal
                    MyBase.Padding = New Padding(0)
                Case DockStyle.Bottom
                    Header.Height = header_height_normal
                    MyBase.Padding = New Padding(0, mPadding, 0, 1)
                Case DockStyle.Top
                    Header.Height = header_height_normal
                    MyBase.Padding = New Padding(0, 0, 0, mPadding)
                Case DockStyle.Left, DockStyle.Right
                    Header.Height = header_height_normal
                    MyBase.Padding = New Padding(mPadding, 0, mPadding, 1)
                Case DockStyle.None
                    Header.Height = header_height_normal
                    MyBase.Padding = New Padding(mPadding, 0, mPadding, mPadding)
            End Select
        End If
        ResumeLayout()
    End Sub

    ''' <summary>
    ''' Suspends every registered panel so that set_all_instances_positions can move them all
    ''' without a layout after each change. It must be paired with resume_all_layout.
    ''' </summary>
    Friend Shared Sub supsend_all_layout()
        For Each item In instances
            With item
                .SuspendLayout()
            End With
        Next
    End Sub
    ''' <summary>
    ''' ResumeLayout(False) followed by PerformLayout gives each panel exactly one forced layout
    ''' after a bulk change.
    ''' </summary>
    Friend Shared Sub resume_all_layout()
        For Each item In instances
            With item
                .ResumeLayout(False)
                .PerformLayout()
            End With
        Next
    End Sub
    ''' <summary>
    ''' Appends name, separator, GetPositionData and separator for each named panel, so "a" and "b"
    ''' give "a|d1|b|d2|" with | standing for the separator. Unnamed panels are skipped because
    ''' restoring matches by Name. GetPositionData calls SaveRect, so saving also refreshes each
    ''' panel's remembered rectangles.
    ''' </summary>
    Public Shared Function get_all_instances_positions() As String
        Dim result As String = ""
        For Each item In instances
            With item
                If Len(.Name) > 0 Then
                    result &= .Name & null_splitter & .GetPositionData & null_splitter
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Reverses get_all_instances_positions. Splitting "a|x|b|y|" gives five elements (0 to 4), and
    ''' the loop runs i = 0, 2 up to the upper bound minus one, reading the pairs (a,x) and (b,y)
    ''' and ignoring the trailing empty element. If a name appears twice, the later pair wins in the
    ''' dictionary.
    ''' </summary>
    Public Shared Sub set_all_instances_positions(ByVal value As String, Optional ByVal do_not_resume As Boolean = False)
        supsend_all_layout()
        Dim data() As String = Split(value, null_splitter)
        Dim Name, Value_ As String
        Dim Values As New Dictionary(Of String, String)
        For i As Integer = 0 To data.GetUpperBound(0) - 1 Step 2
            Name = data(i)
            Value_ = data(i + 1)
            Values(Name) = Value_
        Next
        For pass = 0 To 0
            ' Runs over an array snapshot of the registry, so the loop does not depend on the list
            ' while SetPositionData re-parents panels and creates windows.
            For Each item In instances.ToArray
                With item
                    If Values.ContainsKey(.Name) Then .SetPositionData(Values(.Name))
                End With
            Next
        Next

        ' After every panel has its position, each Fill panel that is frontmost among its tab
        ' siblings is displayed. Display runs ChechTabs, which hides the other tabs.
        For Each item In instances.ToArray
            With item
                If .TopTabbed Then .Display()
            End With
        Next
        ' do_not_resume lets the caller keep all panels suspended and call resume_all_layout
        ' itself later.
        If do_not_resume = False Then
            resume_all_layout()
        End If
    End Sub
    ''' <summary>
    ''' When true, a floating panel can be dropped into any suitable panel or form under the cursor,
    ''' and that container becomes its new home. When false, only its original container is a
    ''' target.
    ''' </summary>
    <Description("Элемент может встраиваться в другие контейнеры")> _
    <[ReadOnly](False)> _
    <DefaultValue(False)> _
    <DesignOnly(False)> _
    Public Property MultiParent As Boolean = False
    ''' <summary>
    ''' When true, the drop side is chosen freely from the cursor's distance to each edge, and
    ''' GetExtremeControl uses a 25px margin instead of 50. When false, the panel keeps the axis of
    ''' its current dock.
    ''' </summary>
    <Description("Элемент может занимать в макете все положения (right - left - top - bottom - fill)")> _
    <[ReadOnly](False)> _
    <DefaultValue(False)> _
    <DesignOnly(False)> _
    Public Property MultiDock As Boolean = False
    ''' <summary>
    ''' When true, the floating window is owned by the home container's form, so it stays above it.
    ''' DoUnform passes ownership of such windows on when their owner window goes away.
    ''' </summary>
    <Description("При отделении в отдельное окно, оно будет оставаться поверх несущего")> _
    <[ReadOnly](False)> _
    <DefaultValue(False)> _
    <DesignOnly(False)> _
    Public Property StayOverForm As Boolean = False
    ''' <summary>
    ''' Checked by FlyPanel_MouseMove before any edge-drag cursor or resize.
    ''' </summary>
    <Description("Возможность изменять размер элемента пользователю")> _
    <[ReadOnly](False)> _
    <DefaultValue(True)> _
    <DesignOnly(False)> _
    Public Property CanResize As Boolean = True
    ''' <summary>
    ''' Controls whether the close glyph is drawn in the highlighted header and whether clicking
    ''' that area hides the panel.
    ''' </summary>
    <Description("Показывать крестик в заголовке, которым пользователь может скрыть элемент")> _
    <[ReadOnly](False)> _
    <DefaultValue(True)> _
    <DesignOnly(False)> _
    Public Property CanClose As Boolean = True
    ''' <summary>
    ''' Display and tab clicks call Focus only when this is true.
    ''' </summary>
    <Description("Автометически получать фокус, при показе, изменении статуса")> _
    <[ReadOnly](False)> _
    <DefaultValue(True)> _
    <DesignOnly(False)> _
    Public Property Focusing As Boolean = True
    <Description("Возможность открепления элемента в отдельное окно")> _
    <[ReadOnly](False)> _
    <DefaultValue(True)> _
    <DesignOnly(False)> _
    Public Property CanFly As Boolean = True

    Private mAvtoHideHeader As Boolean = False
    ''' <summary>
    ''' Client area of the floating window in screen coordinates. When its width or height is zero,
    ''' SaveRect fills it with an estimate taken from the docked size.
    ''' </summary>
    Private MySaveFormedRect As Rectangle
    ''' <summary>
    ''' Docked bounds in screen coordinates. Its width or height also sets how deep the drop preview
    ''' is along the chosen side, so the 150x150 default sizes the first preview.
    ''' </summary>
    Private MySaveRect As Rectangle = New Rectangle(0, 0, 150, 150)

    ''' <summary>
    ''' The deepest child under the panel's top-left corner while the header auto-hides. Because it
    ''' is WithEvents, assigning it moves the TOPLEFT_MouseMove handler to the new control.
    ''' </summary>
    Private WithEvents TOPLEFT As Control
    Private rounds_source As Bitmap
    Private rounds2_source As Bitmap
    Private close_source As Bitmap
    Private close2_source As Bitmap
    Private Property ActiveHeaderColor As Color
    Private Property HeaderColor As Color
    Private Property ActiveHeaderTextColor As Color
    Private Property HeaderTextColor As Color
    ''' <summary>
    ''' Container the panel returns to when it stops floating. DoFormedOn sets it, and
    ''' myform_moves_stop may replace it with abstractParent when MultiParent is on.
    ''' </summary>
    Private myParent As Control
    Private myParentForm As System.Windows.Forms.Form
    ''' <summary>
    ''' myDockState is the side that will be applied on drop and is updated live while dragging.
    ''' RelictDockState is what DoUnform restores and what GetPositionData saves.
    ''' </summary>
    Private myDockState As DockStyle
    Private RelictDockState As DockStyle
    ''' <summary>
    ''' The floating window while the panel is torn off. Nothing means the panel is docked, which is
    ''' exactly what IsFormed tests.
    ''' </summary>
    Private myform As form
    Private myFakeFrom As System.Windows.Forms.Form ' display a form at place, that accept thise panel
    Private MyText As String
    ''' <summary>
    ''' IsHighlight means the mouse is over the header, and IsCloseHighlight means it is over the
    ''' last 21px where the close glyph sits. IsStartMoveOut is set while a tear-off drag is
    ''' starting.
    ''' </summary>
    Private IsHighlight, IsCloseHighlight, IsStartMoveOut As Boolean
    ''' <summary>
    ''' Raised with True when the panel becomes a floating window and with False after it is docked
    ''' again.
    ''' </summary>
    Public Event FormedStateChenge(ByRef sender As Object, ByVal formed As Boolean)
    ''' <summary>
    ''' Recoloured copies of the close glyph sources. close_2 is drawn when the cursor is over the
    ''' glyph.
    ''' </summary>
    Private close_1, close_2 As Bitmap 'close bitmaps
    Private Rounds_i, Rounds_ii As Bitmap     ' corners
    Private Const SizeHolderSize As Integer = 1
    Private myIsRounded As Boolean = True
    ''' <summary>
    ''' HeaderBitmap caches the plain or collapsed header, and TabsBitmap is the reused surface for
    ''' a tab strip.
    ''' </summary>
    Private HeaderBitmap As Bitmap
    Private TabsBitmap As Bitmap
    ''' <summary>
    ''' Cache key for the last render (highlight, close highlight, whether tabs were drawn). It also
    ''' records which tab panel was under the mouse, which the mouse handlers use.
    ''' </summary>
    Private CurrentHeaderState As headerDrawState

    Private Structure headerDrawState
        Public highlight As Boolean
        Public close_highlight As Boolean
        Public hasTabs As Boolean
        Public hightlightpanel As fly_panel
    End Structure

    Public Property IsRoundedHeader As Boolean
        Get
            Return myIsRounded
        End Get
        Set(ByVal value As Boolean)
            ' Repaints only on a real change.
            If myIsRounded = value Then Exit Property
            myIsRounded = value
            Refresh()
        End Set

    End Property
    ''' <summary>
    ''' Свойство устанавливает, нужно ли скрывать хеадер
    ''' </summary>
    <Description("Скрывать заголовок")> _
    <[ReadOnly](False)> _
    <DefaultValue(False)> _
    <DesignOnly(False)> _
    Public Property AvtoHideHeader As Boolean
        Get
            Return mAvtoHideHeader
        End Get
        Set(ByVal value As Boolean)
            ' Enabling this at runtime hides the header. overwrite forces SetHeaderState to act
            ' even if the header is already hidden.
            mAvtoHideHeader = value
            ' In design mode enabling does nothing more, so the header stays visible for layout
            ' work.
            If Not DesignMode AndAlso mAvtoHideHeader Then
                SetHeaderState(False, True)
                Exit Property
            End If
            ' Disabling docks the header back to the top. SendToBack makes it the first control
            ' docked, so it takes the topmost strip above any other Top children.
            If Not mAvtoHideHeader Then
                Header.Dock = DockStyle.Top
                Header.SendToBack()
                Header.Height = header_height_normal
                SetHeaderState(True, True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Win32 calls used to move mouse capture between tab headers, to start the window drag, and to
    ''' read the cursor in screen coordinates.
    ''' </summary>
    Private Declare Sub ReleaseCapture Lib "user32" ()
    Private Declare Sub SetCapture Lib "user32" (ByVal hwnd As IntPtr)
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As Int32, ByVal wParam As Int32, ByVal lParam As IntPtr) As IntPtr
    Private Declare Function GetCursorPos Lib "user32" (ByRef lpPoint As Point) As Integer

    ''' <summary>
    ''' Only for auto-hidden headers. The header is undocked and laid over the content at full
    ''' width, so showing it does not shift the children. Header_MouseLeave hides it again.
    ''' </summary>
    Public Sub ShowHeader()
        If AvtoHideHeader = False Then Exit Sub
        Header.Dock = DockStyle.None
        Header.Visible = True
        Header.Dock = DockStyle.None
        Header.Bounds = New Rectangle(0, 0, Width, header_height_normal)
        Header.BringToFront()
        Header.Height = header_height_normal
    End Sub
    ''' <summary>
    ''' Typed as Object; the getter returns a Boolean that says whether a floating window exists.
    ''' Setting True tears the panel off at its saved floating rectangle. Setting False docks it
    ''' back into myParent with BringToFront ordering, because the over-control passed in is
    ''' myParent itself.
    ''' </summary>
    Public Property IsFormed() As Object
        Get
            Return If(myform Is Nothing, False, True)
        End Get
        Set(ByVal value As Object)
            If DesignMode Then Exit Property
            If value Then
                DoFormedOn()
                ' By now this panel's Parent is its own window, so only the docked Fill siblings
                ' left in the home container match. The first of them is shown so the tab area is
                ' not left empty.
                Dim T As fly_panel = checkTabsAfterFormed()
                If T IsNot Nothing Then T.Display()
                RaiseEvent FormedStateChenge(Me, True)
            Else
                DoUnform(myParent)
                ControlSelect = Nothing
                myform = Nothing
            End If
        End Set
    End Property
    ''' <summary>
    ''' Relies on hasTabs from the last render, that is, on whether this panel was drawn as part of
    ''' a tab strip before it floated. It returns the first registered Fill panel whose Parent is
    ''' this panel's home container, or Nothing.
    ''' </summary>
    Private Function checkTabsAfterFormed() As fly_panel
        If CurrentHeaderState.hasTabs Then
            For Each item In instances
                If item.Dock = Windows.Forms.DockStyle.Fill AndAlso item.Parent Is Mother Then Return item
            Next
        End If
        Return Nothing
    End Function

    <Description("Название панельки, клмн")> _
    <ComponentModel.EditorBrowsable(EditorBrowsableState.Always)> _
    <DisplayName("Caption")> _
    Public Property Caption As String
        Get
            Return MyText
        End Get
        Set(ByVal value As String)
            ' The cached header bitmap is disposed so the next paint re-renders the new text. A
            ' floating window's title follows the caption.
            MyText = value
            If HeaderBitmap IsNot Nothing Then HeaderBitmap.Dispose()
            HeaderBitmap = Nothing
            Header.Refresh()
            If myform IsNot Nothing Then myform.Text = MyText
        End Set
    End Property

    ''' <summary>
    ''' Header-relative point of the last left press, used for the tear-off threshold and for
    ''' placing the window under the cursor.
    ''' </summary>
    Private MouseDownPoint As Point
    ''' <summary>
    ''' Drop target chosen during a drag. Nothing means releasing the mouse will not dock the panel.
    ''' </summary>
    Private ControlSelect As Control
    Private abstractParent As Control
    ''' <summary>
    ''' Cursor offset inside the new floating window, used once by PositeFormToMouse.
    ''' </summary>
    Private MouseOnForm As Point = Point.Empty
    ''' <summary>
    ''' Last header X in panel coordinates, used to find the hovered tab. -10 lies left of every
    ''' tab, so no tab matches.
    ''' </summary>
    Private LastMousePosition As Point = Point.Empty

    ''' <summary>
    ''' Besides recording the press, pressing on a tab that belongs to another panel makes that
    ''' panel visible immediately.
    ''' </summary>
    Private Sub Header_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Header.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            MouseDownPoint = e.Location
        End If
        With CurrentHeaderState
            If .hasTabs AndAlso Not .hightlightpanel Is Nothing AndAlso Not .hightlightpanel Is Me Then
                .hightlightpanel.Visible = True
            End If

        End With

    End Sub
    Private Sub Header_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Header.MouseEnter
        IsHighlight = True : Header.Refresh()
    End Sub
    ''' <summary>
    ''' An auto-hide header simply disappears. Otherwise both highlights are cleared and the
    ''' remembered X is moved off the strip so no tab stays highlighted.
    ''' </summary>
    Private Sub Header_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Header.MouseLeave
        If AvtoHideHeader Then
            Header.Visible = False
        Else
            IsHighlight = False : IsCloseHighlight = False
            LastMousePosition.X = -10
        End If
        Header.Refresh()
    End Sub
    ''' <summary>
    ''' Larger of the two axis distances: (10,3) against (0,0) gives 10.
    ''' </summary>
    Private Shared Function PointMaxDx(ByVal Point1 As Point, ByVal Point2 As Point) As Integer
        Return Math.Max(Math.Abs(Point1.X - Point2.X), Math.Abs(Point1.Y - Point2.Y))
    End Function

    ''' <summary>
    ''' Returns the floating window while the panel floats, otherwise the remembered home container,
    ''' otherwise the WinForms parent.
    ''' </summary>
    Public Overloads ReadOnly Property Parent As Control
        Get
            If myform IsNot Nothing Then Return myform
            If myParent IsNot Nothing Then Return myParent
            Return MyBase.Parent
        End Get
    End Property
    ''' <summary>
    ''' The home container, ignoring any floating window.
    ''' </summary>
    Public ReadOnly Property Mother As Control
        Get
            Return If(myParent Is Nothing, MyBase.Parent, myParent)
        End Get
    End Property
    Private Function GetParentForm(ByVal parentObject As Object) As System.Windows.Forms.Form
        Return parentObject.FindForm
    End Function
    ''' <summary>
    ''' Shrinks the target by 1px on each side, then widens any dimension under 30 back toward 30
    ''' around its centre. A width of 10 grows by 10 on each side to 30, and 11 grows by 9 to 29.
    ''' </summary>
    Private Sub ShowFakeAtRC(ByVal rect As Rectangle)
        rect.Inflate(-1, -1)
        If rect.Width < header_height_overwrite Then rect.Inflate((header_height_overwrite - rect.Width) \ 2, 0)
        If rect.Height < header_height_overwrite Then rect.Inflate(0, (header_height_overwrite - rect.Height) \ 2)

        ' The preview is one borderless, topmost form without a taskbar entry. It is created on
        ' first use and reused afterwards.
        If myFakeFrom Is Nothing Then
            myFakeFrom = New System.Windows.Forms.Form
            With myFakeFrom
                .TopMost = True
                .StartPosition = FormStartPosition.Manual
                .FormBorderStyle = Windows.Forms.FormBorderStyle.None
                .BackColor = Color.CornflowerBlue
                .ShowInTaskbar = False
            End With
        End If

        myFakeFrom.Opacity = 0.3
        myFakeFrom.Bounds = rect
        myFakeFrom.Visible = True
    End Sub
    ''' <summary>
    ''' Does nothing when the panel is not floating.
    ''' </summary>
    Private Sub DoUnform(ByVal overControl As Control)
        If Not IsFormed Then Exit Sub

        ' The window rectangle is saved first, so the next tear-off reopens at the same place.
        SaveRect()
        ' Other floating panels whose home form is this window are re-owned by the home
        ' container's form before this window is disposed.
        For Each item In instances
            If item IsNot Me AndAlso item.IsFormed AndAlso item.Mother.FindForm Is myform AndAlso item.StayOverForm Then
                item.myform.Owner = myParent.FindForm
            End If
        Next

        myParent.SuspendLayout()
        SuspendLayout()
        Dock = RelictDockState
        ' Hidden while it is re-parented and resized; Show at the end reveals it after layout.
        MyBase.Visible = False
        Dim old As Rectangle = GetSavedRect()
        Size = old.Size

        ' The panel is added back before the window is disposed. Disposing a Form also disposes
        ' the controls it still contains.
        myParent.Controls.Add(Me)
        myform.Dispose()
        myform = Nothing
        SetHeaderState(True, False)

        ' Leaves the rest of the parent at least the minimum size. For example, with a parent 400
        ' wide and a Left panel 350 wide, 400 < 445, so the width becomes 305.
        Select Case Dock
            Case DockStyle.Left, DockStyle.Right
                old = myParent.ClientRectangle
                If old.Width < Width + MinPanelWidth Then
                    old = myParent.ClientRectangle
                    Width = old.Width - MinPanelWidth
                End If
            Case DockStyle.Top, DockStyle.Bottom

                old = myParent.ClientRectangle
                If old.Height < Height + MinPanelHeight Then
                    old = myParent.ClientRectangle
                    Height = old.Height - MinPanelHeight
                End If
        End Select

        ' Placing the panel just behind overControl in the z-order makes it dock before that
        ' control. It therefore takes the outer edge and pushes the control inward, which matches
        ' the preview drawn over it. BringToFront docks it last, next to the remaining free area.
        If overControl IsNot myParent Then
            myParent.Controls.SetChildIndex(Me, myParent.Controls.GetChildIndex(overControl) + 1)
        Else
            BringToFront()
        End If
        ' Every Fill child is brought to the front, working from a back-to-front snapshot so the
        ' Controls collection is not walked while it changes. Fill controls are then laid out
        ' after all edge-docked ones. If this panel is Fill, it goes frontmost and becomes the
        ' visible tab.
        Dim LST As List(Of Control) = New List(Of Control)
        For i As Integer = myParent.Controls.Count - 1 To 0 Step -1
            Dim item As Control = myParent.Controls(i)
            LST.Add(item)
        Next

        For Each item In LST
            If item.Dock = Windows.Forms.DockStyle.Fill Then
                item.BringToFront()
            End If
        Next
        If Me.Dock = Windows.Forms.DockStyle.Fill Then
            Me.BringToFront()
        End If
        new_Padding()
        ResumeLayout()
        Location = New Point(Left, Top) : Show()
        ' Resuming through the fly_panel type runs its ResumeLayout overload, which also refreshes
        ' the auto-show link. A plain Control reference would reach only the base method.
        If TypeOf myParent Is fly_panel Then
            CType(myParent, fly_panel).ResumeLayout()
        Else
            myParent.ResumeLayout()
        End If

        RaiseEvent FormedStateChenge(Me, False)
    End Sub
    ''' <summary>
    ''' Called by the window when a move ends. Docking happens only if myform_moves left a drop
    ''' target armed. With MultiParent the home container switches to the candidate, and the live
    ''' dock side becomes the one DoUnform restores.
    ''' </summary>
    Private Sub myform_moves_stop(ByRef sender As form, ByRef MousePoint As Point, ByRef FormRect As Rectangle)
        IsStartMoveOut = False
        If ControlSelect IsNot Nothing Then
            SaveRect()

            If MultiParent AndAlso abstractParent IsNot Nothing Then
                myParent = abstractParent
            End If
            RelictDockState = myDockState
            DoUnform(overControl:=ControlSelect)
            ControlSelect = Nothing
        End If
        If myFakeFrom IsNot Nothing Then myFakeFrom.Hide()
        ' Cleared so the next drag looks up the home form again.
        myParentForm = Nothing
    End Sub
    ''' <summary>
    ''' Centre using integer halves: (10,10,5,5) gives (12,12).
    ''' </summary>
    Private Function GetCenter(ByVal RC As Rectangle) As Point
        Return New Point(RC.Left + RC.Width \ 2, RC.Top + RC.Height \ 2)
    End Function
    ''' <summary>
    ''' Climbs from ctl to the first visible ancestor (or ctl itself) whose Controls collection
    ''' accepts additions. With OnlyPanel, that ancestor must also be a Panel or Form with the
    ''' default AccessibleRole, so setting any other role excludes a panel as a drop target. Returns
    ''' Nothing past the top.
    ''' </summary>
    Private Function GetFreeControls(ByVal ctl As Control, ByVal OnlyPanel As Boolean) As Control
        If ctl Is Nothing Then Return Nothing
        If Not ctl.Controls.IsReadOnly AndAlso ctl.Visible Then
            If (Not OnlyPanel) OrElse ((TypeOf ctl Is System.Windows.Forms.Panel OrElse TypeOf ctl Is System.Windows.Forms.Form) AndAlso ctl.AccessibleRole = Windows.Forms.AccessibleRole.Default) Then
                Return ctl
            End If
        End If
        If ctl.Parent IsNot Nothing Then
            Return GetFreeControls(ctl.Parent, OnlyPanel)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Descends from FindIn through visible children at an absolute screen point and returns the
    ''' deepest one. It converts the point to each level's client coordinates.
    ''' </summary>
    Private Function GetAtomChildAtPoint(ByVal FindIn As Control, ByVal l_abs As Point) As Control
        Dim Astart As Point = FindIn.PointToScreen(Point.Empty)
        Dim l As New Point(l_abs.X - Astart.X, l_abs.Y - Astart.Y)
        Dim C As Control = FindIn.GetChildAtPoint(l, GetChildAtPointSkip.Invisible)
        If (C Is Nothing) OrElse (C Is FindIn) Then Return FindIn
        Return GetAtomChildAtPoint(C, l_abs)
    End Function

    ''' <summary>
    ''' Walks Application.OpenForms from the end toward the start. It skips forms without a handle,
    ''' forms not under the point, unnamed forms that are not floating windows, the excluded form
    ''' and forms owned by another thread.
    ''' </summary>
    Private Function GetVisibleChildAtPoint(ByVal l As Point, Optional ByVal DoNotUseForm As System.Windows.Forms.Form = Nothing) As Control
        ' get form cotnrols
        Dim COLs As FormCollection = open_forms()
        For i As Integer = COLs.Count - 1 To 0 Step -1
            Dim frm As System.Windows.Forms.Form = COLs(i)
            If frm.IsHandleCreated = False Then Continue For
            If frm.Bounds.Contains(l) = False Then Continue For
            If (Len(frm.Name) > 0 OrElse TypeOf frm Is form) = False Then Continue For
            If frm Is DoNotUseForm Then Continue For
            If frm.InvokeRequired Then Continue For
            Dim Astart As Point = frm.PointToScreen(Point.Empty)
            Dim c_l As New Point(l.X - Astart.X, l.Y - Astart.Y)
            Dim result = frm.GetChildAtPoint(c_l, GetChildAtPointSkip.Invisible)
            ' The first form that passes the checks decides the result: the deepest child under
            ' the point, or the form itself if there is none.
            If result IsNot Nothing Then Return GetAtomChildAtPoint(result, l)
            Return frm
        Next
        COLs = Nothing
        Return Nothing
    End Function
    ''' <summary>
    ''' The control's screen rectangle is shrunk by 50px (25 with MultiDock). If the cursor is
    ''' outside that inner area, the search moves to the parent. For a 300x200 panel at the origin,
    ''' the inner area is (50,50,200,100), so a cursor at (20,100) climbs, which lets the user reach
    ''' an outer container's edge.
    ''' </summary>
    Private Function GetExtremeControl(ByVal ctl As Control, ByVal MousePoint As Point) As Control
        ' limit by form
        Dim RC As New Rectangle(ctl.PointToScreen(Point.Empty), ctl.ClientRectangle.Size)
        If MultiDock Then
            RC.Inflate(-25, -25)
        Else
            RC.Inflate(-50, -50)
        End If
        If Not RC.Contains(MousePoint) AndAlso ctl.Parent IsNot Nothing Then
            Return GetExtremeControl(ctl.Parent, MousePoint)
        End If
        Return GetFreeControls(ctl, True)
    End Function

    ''' <summary>
    ''' Returns ctl if it is a fly_panel, otherwise the nearest fly_panel ancestor, otherwise
    ''' Nothing.
    ''' </summary>
    Private Function GetParentFlyPanel(ByVal ctl As Control) As fly_panel
        If TypeOf ctl Is fly_panel Then Return CType(ctl, fly_panel)
        If ctl.Parent IsNot Nothing Then _
                Return GetParentFlyPanel(ctl.Parent)
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs on every move of the floating window with the cursor in screen coordinates. It chooses
    ''' a target container, a sibling to dock beside and a dock side, then positions the preview and
    ''' decides whether a release would dock.
    ''' </summary>
    Private Sub myform_moves(ByRef sender As form, ByRef MousePoint As Point, ByRef FormRect As Rectangle)
        If DesignMode Then Exit Sub
        If myParentForm Is Nothing Then myParentForm = GetParentForm(myParent)
        Dim workingAreaInsideMyParentForm = myParentForm.DesktopBounds

        Dim p As Point = MousePoint
        Dim CTL_xy As Control
        Dim CTL As Control = myParent
        Dim CTLtoFill As Control
        ' With MultiParent the target is derived from the control under the cursor in any open
        ' form except this panel's own window. Without it the target is always the home container.
        If MultiParent Then

            CTL_xy = GetVisibleChildAtPoint(p, myform)
            CTLtoFill = GetFreeControls(CTL_xy, True)

            If CTLtoFill IsNot Nothing AndAlso CTLtoFill.Parent IsNot Nothing Then
                ' start from CTl
                Dim rCT As Control = GetExtremeControl(CTLtoFill, MousePoint)
                If rCT IsNot Nothing Then CTLtoFill = rCT
            End If

            CTL = CTLtoFill
            abstractParent = CTLtoFill
        Else
            CTLtoFill = CTL
            abstractParent = CTL
        End If
        ' With no usable target the preview is hidden and the selection is cleared.
        If CTLtoFill Is Nothing Then
            If myFakeFrom IsNot Nothing Then myFakeFrom.Visible = False : ControlSelect = Nothing
            Exit Sub
        End If
        ' The direct child under the cursor is kept only if it is edge-docked, because only
        ' edge-docked siblings can be docked against.
        Dim CTLunder = CTLtoFill.GetChildAtPoint(CTLtoFill.PointToClient(p), GetChildAtPointSkip.Invisible)
        If CTLunder IsNot Nothing Then
            If CTLunder Is CTLtoFill OrElse CTLunder.Dock = DockStyle.Fill OrElse CTLunder.Dock = DockStyle.None Then
                CTLunder = Nothing
            End If
        End If
        ' Depth of the edge bands: the saved size, but at most a third of the free area. With a
        ' free area of 600x300 and a saved size of 150x150, the bands are 150 and 100 deep,
        ' leaving a 300x100 centre zone.
        Dim RCfill As Rectangle = GetFillRect(CTLtoFill)
        Dim preferH As Integer = Math.Min(MySaveRect.Width, RCfill.Width \ 3)
        Dim preferV As Integer = Math.Min(MySaveRect.Height, RCfill.Height \ 3)
        Dim SensetiveZone As Rectangle = RCfill
        SensetiveZone.Inflate(-preferH, -preferV)

        ' Cursor distances to the top, bottom, left and right of the free area.
        Dim TPd As Integer = p.Y - RCfill.Top
        Dim BPd As Integer = RCfill.Bottom - p.Y
        Dim LPd As Integer = p.X - RCfill.Left
        Dim RPd As Integer = RCfill.Right - p.X
        ' Over an edge sibling, the sibling's side is used. In the centre zone the choice is Fill.
        ' Otherwise the nearest edge wins: with L=20, R=580, T=100 and B=200, min(20,580) <
        ' min(100,200), so the panel goes Left.
        If MultiDock Then
            If CTLunder IsNot Nothing Then
                myDockState = CTLunder.Dock
            Else
                If SensetiveZone.Contains(p) Then

                    myDockState = DockStyle.Fill
                    CTLunder = Nothing
                Else
                    If Math.Min(LPd, RPd) < Math.Min(TPd, BPd) Then
                        If LPd < RPd Then myDockState = DockStyle.Left Else myDockState = DockStyle.Right
                    Else
                        If TPd < BPd Then myDockState = DockStyle.Top Else myDockState = DockStyle.Bottom
                    End If
                    CTLunder = Nothing
                End If
            End If
        Else
            ' Without MultiDock the axis stays fixed. A Left/Right panel takes an edge sibling's
            ' side on the same axis, or otherwise whichever half of the free area holds the
            ' cursor, and Top/Bottom work the same way vertically. Fill stays Fill.
            Select Case myDockState
                Case DockStyle.Left, DockStyle.Right
                    If CTLunder IsNot Nothing Then
                        If CTLunder.Dock = DockStyle.Left OrElse CTLunder.Dock = DockStyle.Right Then
                            myDockState = CTLunder.Dock
                            Exit Select
                        End If
                    End If
                    CTLunder = Nothing
                    Dim C = RCfill.GetCenter()
                    If C.X > p.X Then myDockState = DockStyle.Left Else myDockState = DockStyle.Right

                Case DockStyle.Top, DockStyle.Bottom
                    If CTLunder IsNot Nothing Then
                        If CTLunder.Dock = DockStyle.Top OrElse CTLunder.Dock = DockStyle.Bottom Then
                            myDockState = CTLunder.Dock
                            Exit Select
                        End If
                    End If
                    CTLunder = Nothing
                    Dim C = RCfill.GetCenter()
                    If C.Y > p.Y Then myDockState = DockStyle.Top Else myDockState = DockStyle.Bottom
                Case DockStyle.Fill
                    CTLunder = Nothing
            End Select
        End If
        ' The preview covers the chosen sibling or the whole free area, and ControlSelect records
        ' what the panel will be placed next to.
        Dim FakeRect As Rectangle
        If CTLunder IsNot Nothing Then
            FakeRect = New Rectangle(CTLunder.PointToScreen(Point.Empty), CTLunder.Size)
            ControlSelect = CTLunder
        Else
            FakeRect = RCfill
            ControlSelect = CTL
        End If

        ' Trimmed to the saved depth on the chosen side. Right over a free area from x=100 to
        ' x=700 with a saved width of 150 gives X 550 and Width 150.
        Dim RCx = FakeRect
        Select Case myDockState
            Case DockStyle.Left
                RCx.Width = MySaveRect.Width
            Case DockStyle.Right
                RCx.Width = MySaveRect.Width
                RCx.X = FakeRect.Right - MySaveRect.Width
            Case DockStyle.Top
                RCx.Height = MySaveRect.Height
            Case DockStyle.Bottom
                RCx.Height = MySaveRect.Height
                RCx.Y = FakeRect.Bottom - MySaveRect.Height
        End Select
        ShowFakeAtRC(RCx)
        ' A release docks only while the cursor is inside the preview, and the colour shows
        ' whether the drop is armed.
        If myFakeFrom.Bounds.Contains(p) Then
            myFakeFrom.BackColor = Color.YellowGreen
        Else
            myFakeFrom.BackColor = Color.CornflowerBlue
            ControlSelect = Nothing
        End If
        SaveRect()
    End Sub

    ''' <summary>
    ''' Starts from the client area (for forms) or the full bounds, in screen coordinates. It then
    ''' cuts away each visible edge-docked child. For an 800x600 control at the origin, a Top child
    ''' 50 high gives Y 50 and Height 550, and then a Left child 200 wide gives X 200 and Width 600.
    ''' </summary>
    Public Function GetFillRect(ByVal CTL As Control) As Rectangle
        Dim newRect As Rectangle
        If TypeOf CTL Is System.Windows.Forms.Form Then
            newRect = New Rectangle(CTL.PointToScreen(Point.Empty), CTL.ClientSize)
        Else
            newRect = New Rectangle(CTL.PointToScreen(Point.Empty), CTL.Size)
        End If

        For Each item As Control In CTL.Controls
            If Not item.Visible Then Continue For
            Dim r As Rectangle = New Rectangle(item.PointToScreen(Point.Empty), item.Size)
            If item.Dock = DockStyle.Bottom AndAlso r.Top < newRect.Bottom Then
                newRect.Height = newRect.Height - (newRect.Bottom - r.Top)
            ElseIf item.Dock = DockStyle.Top AndAlso r.Bottom > newRect.Y Then
                newRect.Height = newRect.Height - (r.Bottom - newRect.Y)
                newRect.Y = r.Bottom
            ElseIf item.Dock = DockStyle.Left AndAlso newRect.X < r.Right Then
                newRect.Width = newRect.Width - (r.Right - newRect.X)
                newRect.X = r.Right
            ElseIf item.Dock = DockStyle.Right AndAlso newRect.Right > r.X Then
                newRect.Width = newRect.Width - (newRect.Right - r.X)
            End If
        Next
        Return newRect
    End Function
    Private Function GetSavedFormedRect() As Rectangle
        Return MySaveFormedRect
    End Function
    Private Function GetSavedRect() As Rectangle
        Return MySaveRect
    End Function
    ''' <summary>
    ''' A floating window's client rectangle is recorded only in the Normal state, so minimizing or
    ''' maximizing does not overwrite the restore size.
    ''' </summary>
    Friend Sub SaveRect()
        If IsFormed Then
            If myform.WindowState = FormWindowState.Normal Then
                Dim newRect As New Rectangle(myform.PointToScreen(Point.Empty), myform.ClientRectangle.Size)
                MySaveFormedRect = newRect

            End If
        Else
            ' Docked: the location is always recorded, but only the thickness on the dock axis is.
            ' A missing cross dimension is estimated: Top-docked at 1000x200 with no saved width
            ' gives 200*0.8 + 1000*0.2 = 360.
            Dim r As New Rectangle(PointToScreen(Point.Empty), Size)
            MySaveRect.Location = r.Location

            Select Case Dock
                Case DockStyle.Top, DockStyle.Bottom
                    MySaveRect.Height = r.Height
                    If MySaveRect.Width = 0 Then MySaveRect.Width = r.Height * 0.8 + r.Width * 0.2

                Case DockStyle.Left, DockStyle.Right
                    MySaveRect.Width = r.Width
                    If MySaveRect.Height = 0 Then MySaveRect.Height = r.Width * 0.8 + r.Height * 0.2
            End Select

            ' Until a floating size is known, one is derived from the docked size minus padding
            ' and header. For example, 300x400 docked Left with padding (4,0,4,1) and a 26px
            ' header gives 292x373.
            If MySaveFormedRect.Width = 0 Or MySaveFormedRect.Height = 0 Then
                Dim RC As Rectangle = MySaveRect
                RC.Size = Size
                RC.X += MyBase.Padding.Left
                RC.Y += MyBase.Padding.Top
                RC.Width -= MyBase.Padding.Horizontal
                RC.Height -= MyBase.Padding.Vertical
                RC.Height -= Header.Height
                MySaveFormedRect = RC


            End If

        End If
    End Sub
    ''' <summary>
    ''' A point of (0,0), which is also the default, means the window opens at the saved floating
    ''' location. Does nothing if the panel is already floating.
    ''' </summary>
    Private Sub DoFormedOn(Optional ByVal l As Point = Nothing)
        If IsFormed Then Exit Sub
        SaveRect()
        SuspendLayout()
        ' The header is hidden because the window's title bar replaces it.
        SetHeaderState(False, True)
        myform = New form

        myParent = MyBase.Parent
        myDockState = Dock
        RelictDockState = myDockState
        Dim OldRC As Rectangle = GetSavedFormedRect()
        If l.X = 0 And l.Y = 0 Then l.X = OldRC.Left : l.Y = OldRC.Top
        With myform
            .StartPosition = FormStartPosition.Manual
            ' This sets the window's own Parent field, not Control.Parent. WndProc and the key
            ' handlers use it as the back-reference.
            .Parent = Me
            .registerMovingCallBack(New form.MovingCallBack(AddressOf myform_moves))
            .registerMovingEndCallBack(New form.MovingCallBack(AddressOf myform_moves_stop))
            ' The frame offset between the outer bounds and the client origin is measured here.
            ' Adding it to the point puts the client area exactly at l.
            Dim RC As Rectangle = .Bounds
            Dim ARC As Rectangle = New Rectangle(.PointToScreen(Point.Empty), .ClientSize)
            Dim x_d As Integer = RC.X - ARC.X
            Dim y_d As Integer = RC.Y - ARC.Y

            .Text = GetText()
            .ClientSize = OldRC.Size
            .Controls.Add(Me)
            .Left = l.X + x_d
            .Top = l.Y + y_d
            ' The window is kept on the working area of the screen that holds its centre. An
            ' oversized window is reduced to the area size minus 16, and one lying entirely past
            ' an edge is pulled back in.
            Dim RCB As Rectangle = Screen.GetWorkingArea(New Point(.Left + .Width / 2, (.Height / 2 + .Top)))
            If myform.Width > RCB.Width Then myform.Width = RCB.Width - 16
            If myform.Height > RCB.Height Then myform.Height = RCB.Height - 16
            If myform.Left > RCB.Right Then myform.Left = RCB.Right - myform.Width
            If myform.Left + myform.Width < RCB.Left Then myform.Left = RCB.Left
            If myform.Top > RCB.Bottom Then myform.Top = RCB.Bottom - myform.Height
            If myform.Top + myform.Height < RCB.Top Then myform.Top = RCB.Top
        End With
        Dock = DockStyle.Fill
        new_Padding()

        ResumeLayout(True)

        ' Ownership keeps the window above the home form when StayOverForm is set.
        If StayOverForm Then myform.Owner = myParent.FindForm
        ' Follows the requested visibility, so a panel saved as hidden comes back as a hidden
        ' window.
        myform.Visible = aVisible
    End Sub

    ''' <summary>
    ''' Same placement and screen clamping as DoFormedOn, applied to a window that already exists.
    ''' SetPositionData uses it when restoring.
    ''' </summary>
    Private Sub PositeFormToRect(ByVal SavedRect As Rectangle)
        If IsFormed Then

            Dim l As New Point(SavedRect.Left, SavedRect.Top)
            With myform
                Dim RC As Rectangle = .Bounds
                Dim ARC As Rectangle = New Rectangle(.PointToScreen(Point.Empty), .ClientSize)
                Dim x_d As Integer = RC.X - ARC.X
                Dim y_d As Integer = RC.Y - ARC.Y
                .ClientSize = SavedRect.Size
                .Controls.Add(Me)
                .StartPosition = FormStartPosition.Manual

                .Left = l.X + x_d
                .Top = l.Y + y_d
                Dim RCB As Rectangle = Screen.GetWorkingArea(New Point(.Left + .Width / 2, (.Height / 2 + .Top)))
                If myform.Width > RCB.Width Then myform.Width = RCB.Width - 16
                If myform.Height > RCB.Height Then myform.Height = RCB.Height - 16
                If myform.Left > RCB.Right Then myform.Left = RCB.Right - myform.Width
                If myform.Left + myform.Width < RCB.Left Then myform.Left = RCB.Left
                If myform.Top > RCB.Bottom Then myform.Top = RCB.Bottom - myform.Height
                If myform.Top + myform.Height < RCB.Top Then myform.Top = RCB.Top
            End With


        End If
    End Sub

    ''' <summary>
    ''' Used when a drag is handed to another tab. That panel measures its own tear-off threshold
    ''' from the original press point.
    ''' </summary>
    Friend Sub SetMouseDownPoint(ByVal mp As Point)
        MouseDownPoint = mp
        LastMousePosition = mp
    End Sub
    ''' <summary>
    ''' StartResizePoint is the press location for edge resizing.
    ''' </summary>
    Private StartResizePoint As Point
    ''' <summary>
    ''' aVisible is the requested visibility, kept apart from whether a window exists.
    ''' GetPositionData saves it.
    ''' </summary>
    Private aVisible As Boolean = True
    Private Sub Header_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Header.MouseMove
        ' Stored in panel coordinates, that is, the header offset by the panel padding, to match
        ' the tab positions in the rendered strip.
        LastMousePosition = New Point(e.X + MyBase.Padding.Left, e.Y + MyBase.Padding.Top)
        If Not IsFormed Then
            ' Tear-off requires the left button, more than MouseSensitivity pixels of travel and a
            ' docked panel. Dock None never tears off.
            If e.Button = Windows.Forms.MouseButtons.Left AndAlso PointMaxDx(e.Location, MouseDownPoint) > MouseSensitivity AndAlso Dock <> DockStyle.None Then

                ' Dragging on another panel's tab moves mouse capture to that tab's header, so
                ' that panel tears off instead. With no tab hovered, the drag is ignored.
                If CurrentHeaderState.hasTabs AndAlso (Not CurrentHeaderState.hightlightpanel Is Me) Then
                    If CurrentHeaderState.hightlightpanel Is Nothing Then Exit Sub
                    Dim CPanel As fly_panel = CurrentHeaderState.hightlightpanel
                    ReleaseCapture()

                    CPanel.BringToFront()
                    CPanel.SetMouseDownPoint(MouseDownPoint)
                    SetCapture(CPanel.Header.Handle)
                    Exit Sub
                End If

                SaveRect()
                ' Panel origin shifted by the mouse travel since the press. The following branches
                ' adjust X so the cursor keeps a sensible spot inside a window of a different
                ' width.
                Dim startMovePoint = PointToScreen(Point.Empty)
                startMovePoint.X -= (MouseDownPoint.X - e.X)
                startMovePoint.Y -= (MouseDownPoint.Y - e.Y)
                ' When the window is wider, positions scale by K. Docked 200 wide and floating 400
                ' wide gives K = 2: X moves left by (400 - 200) * 2 = 400, and a press at 50
                ' places the cursor 100px into the window.
                If GetSavedFormedRect.Width > Me.Bounds.Width Then
                    Dim K As Double = GetSavedFormedRect.Width / Header.Width
                    startMovePoint.X -= ((GetSavedFormedRect.Width - Bounds.Width) * K)
                    MouseOnForm.X = MouseDownPoint.X * K
                Else
                    ' When the window is narrower, it is centred under the cursor but kept within
                    ' the docked panel's span.
                    If e.X > Width \ 2 Then
                        startMovePoint.X = Math.Min(startMovePoint.X + e.X - GetSavedFormedRect.Width \ 2, startMovePoint.X + (Bounds.Width - GetSavedFormedRect.Width))
                    Else
                        startMovePoint.X = Math.Max(startMovePoint.X + e.X - GetSavedFormedRect.Width \ 2, startMovePoint.X)
                    End If
                    ' The in-window cursor X keeps its distance from the nearer end. With a
                    ' floating width of 100, a docked width of 300 and a press at 250, the result
                    ' is max(50, 100 - 50) = 50.
                    If MouseDownPoint.X > Header.Width \ 2 Then
                        MouseOnForm.X = Math.Max(GetSavedFormedRect.Width \ 2, GetSavedFormedRect.Width - (Bounds.Width - MouseDownPoint.X))
                    Else
                        MouseOnForm.X = Math.Min(GetSavedFormedRect.Width \ 2, MouseDownPoint.X)
                    End If

                End If

                MouseOnForm.Y = MouseDownPoint.Y
                ' Creates and shows the window, reveals a tab left behind, and then hands the drag
                ' to the window.
                DoFormedOn(startMovePoint)
                IsStartMoveOut = True
                myform.Visible = True
                Dim previewedTab As fly_panel = checkTabsAfterFormed()
                If previewedTab IsNot Nothing AndAlso Not previewedTab Is Me Then DirectCast(previewedTab, Control).Visible = True
                DoMoveForm()
                RaiseEvent FormedStateChenge(Me, True)
            End If
            ' A tab strip is repainted on every move because the hovered tab depends on X.
            ' Otherwise the close highlight flips when X enters or leaves the last 21px, and
            ' repaints happen only on change.
            If CurrentHeaderState.hasTabs Then
                Header.Refresh()
            Else
                If e.X > Header.Width - 21 Then
                    If IsCloseHighlight = False Then
                        IsCloseHighlight = True : Header.Refresh()
                    End If
                Else
                    If IsCloseHighlight = True Then
                        IsCloseHighlight = False : Header.Refresh()
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Moves the window so the cursor sits at MouseOnForm inside it, 8px higher, and then clears
    ''' the offset so it applies only once.
    ''' </summary>
    Private Sub PositeFormToMouse()
        Dim myNewPoint As Point
        GetCursorPos(myNewPoint)
        Dim old As Rectangle = myform.Bounds
        myform.Location = New Point(myNewPoint.X - MouseOnForm.X, myNewPoint.Y - MouseOnForm.Y - 8)
        MouseOnForm = Point.Empty

    End Sub
    ''' <summary>
    ''' Releases capture so the header stops receiving the mouse. It then sends &amp;HA1 with wParam
    ''' 2 to the window, whose WndProc handles that pair by recording where the cursor grabbed the
    ''' window before the base procedure processes the message.
    ''' </summary>
    Private Sub DoMoveForm()
        ReleaseCapture()
        If MouseOnForm <> Point.Empty Then PositeFormToMouse()
        SendMessage(myform.Handle, &HA1, 2, IntPtr.Zero)

    End Sub
    ''' <summary>
    ''' Normally the source area starts at the panel padding, so the header shows the part of the
    ''' bitmap that the panel's own Paint leaves under it. An auto-hidden header floats over the
    ''' content and draws from the bitmap origin.
    ''' </summary>
    Private Sub Header_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Header.Paint
        Dim screen As Graphics = e.Graphics
        Dim RectAll As Rectangle = New Rectangle(Point.Empty, Header.Size)
        Dim ToRect As Rectangle = New Rectangle(New Point(MyBase.Padding.Left, MyBase.Padding.Top), RectAll.Size)
        Dim tbm As Bitmap
        If AvtoHideHeader Then
            tbm = RenderHeader(IsHighlight, IsCloseHighlight, False, New Padding())
            ToRect = RectAll
        Else
            tbm = RenderHeader(IsHighlight, IsCloseHighlight, False, New Padding())
        End If
        If tbm IsNot Nothing Then screen.DrawImage(tbm, RectAll, ToRect, GraphicsUnit.Pixel)

        screen = Nothing
    End Sub
    Private Function GetText() As String
        ' Nothing converts to 0 here, so an empty caption (or one that is Nothing) falls back to
        ' Name.
        If Len(MyText) = Nothing Then Return Name
        GetText = MyText
    End Function

    Private Sub FlyPanel_ControlAdded(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        ' The header is sent to the back so it docks first and stays above each newly added child.
        Header.SendToBack()
        DoLinkAutoShow()
    End Sub

    ''' <summary>
    ''' Also called on parent change and lazily from the paint code. It drops the header cache and
    ''' derives the four header colours from BackColor and ForeColor with _color.fade. It then
    ''' rebuilds the recoloured glyphs, and tints the corner image against the parent's colour only
    ''' when a parent exists.
    ''' </summary>
    Private Sub FlyPanel_ForeColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ForeColorChanged, Me.BackColorChanged
        HeaderBitmap = Nothing
        ActiveHeaderTextColor = _color.fade(BackColor, ForeColor, 250)
        HeaderTextColor = _color.fade(BackColor, ForeColor, 130)
        ActiveHeaderColor = _color.fade(BackColor, ForeColor, 33)
        HeaderColor = _color.fade(BackColor, ForeColor, 53)
        close_1 = New Bitmap(close_source)
        close_2 = New Bitmap(close2_source)
        SetColorToImage(close_1, ForeColor)
        SetColorToImage(close_2, ForeColor)
        Rounds_i = New Bitmap(rounds_source)
        If MyBase.Parent IsNot Nothing Then SetColorToImage(Rounds_i, MyBase.Parent.BackColor, HeaderColor)
        Refresh()
    End Sub


    Private Sub FlyPanel_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            StartResizePoint = e.Location
        End If
    End Sub

    Private Sub FlyPanel_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
        DoLinkAutoShow()
    End Sub

    Private Sub FlyPanel_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Without buttons, the cursor becomes a resize shape over the padded inner edge. With the left
    ''' button held and that shape showing, the panel resizes, clamped between the minimum size and
    ''' MaxWidth or MaxHeight. A floating panel never resizes here.
    ''' </summary>
    Private Sub FlyPanel_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If Not CanResize Then Exit Sub
        If myform IsNot Nothing Then Exit Sub

        If e.Button = Windows.Forms.MouseButtons.None Then
            If Dock = DockStyle.Left AndAlso e.X >= Width - MyBase.Padding.Right OrElse Dock = DockStyle.Right AndAlso e.X <= MyBase.Padding.Left Then
                Cursor = Cursors.SizeWE
            ElseIf Dock = DockStyle.Top AndAlso e.Y >= Height - MyBase.Padding.Bottom OrElse Dock = DockStyle.Bottom AndAlso e.Y <= MyBase.Padding.Top Then
                Cursor = Cursors.SizeNS
            Else
                Cursor = Cursors.Default
            End If
        ElseIf e.Button = Windows.Forms.MouseButtons.Left AndAlso Cursor = Cursors.SizeWE Then
            ' For a Right panel the left edge moves with the mouse, so the press point stays valid
            ' in panel coordinates.
            If Dock = DockStyle.Right Then
                Width = Math.Max(Math.Min(Width \ 1 + StartResizePoint.X - e.X, MaxWidth(Me)), MinPanelWidth)
            ElseIf Dock = DockStyle.Left Then
                Dim anew = Math.Max(Math.Min(Width \ 1 - StartResizePoint.X + e.X, MaxWidth(Me)), MinPanelWidth)
                Dim diff = anew - Width
                Width = anew
                StartResizePoint.X += diff
            End If
        ElseIf e.Button = Windows.Forms.MouseButtons.Left AndAlso Cursor = Cursors.SizeNS Then
            If Dock = DockStyle.Bottom Then
                Height = Math.Max(Math.Min(Height \ 1 + StartResizePoint.Y - e.Y, MaxHeight(Me)), MinPanelHeight)
            ElseIf Dock = DockStyle.Top Then
                Dim anew = Math.Max(Math.Min(Height \ 1 - StartResizePoint.Y + e.Y, MaxHeight(Me)), MinPanelHeight)
                Dim diff = anew - Height
                Height = anew
                StartResizePoint.Y += diff
            End If
        End If
    End Sub
    ''' <summary>
    ''' Parent client width minus what the other children need. It also fills myParent if it is
    ''' still empty.
    ''' </summary>
    Public Function MaxWidth(ByVal forCTL As Control) As Integer
        If myParent Is Nothing Then myParent = MyBase.Parent
        Return forCTL.Parent.ClientSize.Width - MinWidth(forCTL)
    End Function
    ''' <summary>
    ''' Sums the parent's horizontal padding and the widths of the other visible Left/Right
    ''' children. For the first visible Fill child it adds that child's own minimum, computed around
    ''' its first child, plus that first child's width if it is edge-docked. An empty Fill child
    ''' adds MinPanelWidth. For example, one Left sibling of 150 and an empty Fill give 245, so an
    ''' 800-wide parent allows 555.
    ''' </summary>
    Public Shared Function MinWidth(ByVal forCTL As Control) As Integer
        Dim CTL As Control = forCTL.Parent
        Dim MinW As Integer = CTL.Padding.Left + CTL.Padding.Right
        Dim hadFill As Boolean = False
        For I = 0 To CTL.Controls.Count - 1
            Dim C As Control = CTL.Controls(I)
            If C.Visible And Not forCTL Is C Then
                If C.Dock = DockStyle.Left Or C.Dock = DockStyle.Right Then
                    MinW += C.Width
                ElseIf C.Dock = DockStyle.Fill AndAlso hadFill = False Then
                    hadFill = True
                    If C.Controls.Count > 0 Then
                        Dim CC As Control = C.Controls(0)
                        MinW += MinWidth(CC)
                        If CC.Visible Then
                            Select Case CC.Dock
                                Case DockStyle.Left, DockStyle.Right
                                    MinW += CC.Width
                            End Select
                        End If
                    Else
                        MinW += MinPanelWidth
                    End If
                End If
            End If
        Next
        Return Math.Max(MinW, MinPanelWidth)
    End Function
    Public Function MaxHeight(ByVal forCTL As Control) As Integer
        If myParent Is Nothing Then myParent = MyBase.Parent
        Return forCTL.Parent.ClientSize.Height - MinHeight(forCTL)
    End Function
    ''' <summary>
    ''' Vertical counterpart of MinWidth, using Top/Bottom children, vertical padding and
    ''' MinPanelHeight.
    ''' </summary>
    Public Shared Function MinHeight(ByVal forCTL As Control) As Integer
        Dim CTL As Control = forCTL.Parent
        Dim MinH As Integer = CTL.Padding.Bottom + CTL.Padding.Top
        Dim hadFill As Boolean = False
        For I = 0 To CTL.Controls.Count - 1
            Dim C As Control = CTL.Controls(I)
            If C.Visible And Not forCTL Is C Then
                If C.Dock = DockStyle.Bottom Or C.Dock = DockStyle.Top Then
                    MinH += C.Height
                ElseIf C.Dock = DockStyle.Fill AndAlso hadFill = False Then
                    hadFill = True
                    If C.Controls.Count > 0 Then
                        Dim CC As Control = C.Controls(0)
                        MinH += MinHeight(CC)
                        If CC.Visible Then
                            Select Case CC.Dock
                                Case DockStyle.Bottom, DockStyle.Top
                                    MinH += CC.Height
                            End Select
                        End If
                    Else
                        MinH += MinPanelHeight
                    End If
                End If
            End If
        Next
        Return Math.Max(MinH, MinPanelHeight)
    End Function
    Private Sub Header_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Header.Resize
        Header.Refresh()
    End Sub
    ''' <summary>
    ''' Rewrites the bitmap in place as 32bpp ARGB, stepping 4 bytes per pixel in blue, green, red,
    ''' alpha order. At 32bpp the stride is width*4, so the walk touches only pixels.
    ''' </summary>
    Private Shared Sub SetColorToImage(ByRef img As Bitmap, ByVal ForeColor As Color, Optional ByVal BackColor As Color = Nothing)
        Dim imageLock As System.Drawing.Imaging.BitmapData = img.LockBits(New Rectangle(Point.Empty, img.Size), Drawing.Imaging.ImageLockMode.ReadWrite, Imaging.PixelFormat.Format32bppArgb)
        Dim back_is_transparent As Boolean = BackColor.A = 0
        Dim ptr As IntPtr, alpha As Byte, newColor As Color

        ptr = imageLock.Scan0
        Dim ptr_end As IntPtr = imageLock.Scan0 + imageLock.Height * imageLock.Stride - 1
        Do While ptr.ToInt64 < ptr_end.ToInt64

            ' With a transparent or default back colour, only RGB is replaced and alpha is kept,
            ' which recolours the glyph shape.
            If back_is_transparent Then
                System.Runtime.InteropServices.Marshal.WriteByte(ptr + 2, ForeColor.R)
                System.Runtime.InteropServices.Marshal.WriteByte(ptr + 1, ForeColor.G)
                System.Runtime.InteropServices.Marshal.WriteByte(ptr + 0, ForeColor.B)
            Else
                ' Otherwise each pixel that is not fully transparent becomes opaque, with its
                ' colour faded by its old alpha. Fully transparent pixels are left as they are.
                alpha = System.Runtime.InteropServices.Marshal.ReadByte(ptr + 3)
                If alpha <> 0 Then
                    newColor = _color.fade(BackColor, ForeColor, alpha)
                    System.Runtime.InteropServices.Marshal.WriteByte(ptr + 3, 255)
                    System.Runtime.InteropServices.Marshal.WriteByte(ptr + 2, newColor.R)
                    System.Runtime.InteropServices.Marshal.WriteByte(ptr + 1, newColor.G)
                    System.Runtime.InteropServices.Marshal.WriteByte(ptr + 0, newColor.B)
                End If
            End If
            ptr = IntPtr.Add(ptr, 4)
        Loop

        img.UnlockBits(imageLock)

    End Sub
    Private Sub FlyPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint


        ' Drawn only when the panel is docked in a parent. The first paint initialises colours and
        ' images if no parent change has done so yet.
        If Not IsFormed AndAlso MyBase.Parent IsNot Nothing Then
            If Rounds_i Is Nothing Then FlyPanel_ParentChanged(sender, e)
            With e
                Dim border_brush As New SolidBrush(_color.fade(BackColor, HeaderColor, -1))
                Dim border_pen As New Pen(border_brush)
                ' After Inflate the border runs from (0, header-2) to the panel's last pixel
                ' column, since DrawRectangle covers width+1 pixels. Without a header it is pulled
                ' up to near the top.
                Dim border_rect As New Rectangle(1, Header.Height - 1, Width - 3, Height - Header.Height - 1)
                If Not Header.Visible Then
                    border_rect.Height += Header.Height - 2
                    border_rect.Y -= Header.Height - 2
                End If
                border_rect.Inflate(1, 1)
                .Graphics.DrawRectangle(border_pen, border_rect)
                border_pen.Dispose() : border_brush.Dispose()
                ' The header bitmap is drawn at the panel origin, including the padding strip. The
                ' Header control paints its own part over it.
                Dim bmp As Bitmap = RenderHeader(IsHighlight, IsCloseHighlight, False)
                If bmp IsNot Nothing Then .Graphics.DrawImageUnscaled(bmp, Point.Empty)
            End With
        End If
    End Sub
    ''' <summary>
    ''' The corner tint depends on the parent's back colour, so the colours are recomputed whenever
    ''' the parent changes.
    ''' </summary>
    Private Sub FlyPanel_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ParentChanged
        FlyPanel_ForeColorChanged(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Simulates a header release (tab switch or close). Header_MouseUp does not read its event
    ''' arguments.
    ''' </summary>
    Public Sub HeaderClick()
        Header_MouseUp(Me, Nothing)
    End Sub
    Private Sub Header_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Header.MouseUp
        ' Clicking another panel's tab shows, focuses and fronts that panel. If that panel
        ' auto-hides its header, this panel hides itself.
        If CurrentHeaderState.hasTabs AndAlso Not CurrentHeaderState.hightlightpanel Is Nothing AndAlso (Not CurrentHeaderState.hightlightpanel Is Me) Then
            With CurrentHeaderState.hightlightpanel
                .Visible = True
                If .Focusing Then .Focus()
                .BringToFront()
                If .AvtoHideHeader Then Visible = False
            End With

        ElseIf Header.Visible AndAlso IsCloseHighlight AndAlso CanClose Then
            Parent.SuspendLayout()
            Visible = False
            Parent.ResumeLayout()
        End If
    End Sub

    ''' <summary>
    ''' While floating, the panel counts as visible only if both the window and the panel are
    ''' visible. Setting the property records the request in aVisible and applies it to both.
    ''' </summary>
    Public Overloads Property Visible As Boolean
        Get
            If IsFormed Then Return myform.Visible And MyBase.Visible
            Return MyBase.Visible
        End Get
        Set(ByVal value As Boolean)
            aVisible = value
            If IsFormed Then myform.Visible = value
            MyBase.Visible = value
        End Set
    End Property

    Private Sub FlyPanel_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Refresh()
        DoLinkAutoShow()
    End Sub
    ''' <summary>
    ''' Backslash-joined control names from the top level down. A panel "left" on form "main" gives
    ''' "main\left", and Nothing gives "".
    ''' </summary>
    Public Shared Function GetParentPath(ByVal CTL As Control) As String
        If CTL Is Nothing Then Return ""
        If CTL.Parent Is Nothing Then Return CTL.Name
        Return GetParentPath(CTL.Parent) & "\" & CTL.Name
    End Function
    Private Shared Function open_forms() As FormCollection
        Return Application.OpenForms
    End Function

    ''' <summary>
    ''' Reverses GetParentPath. The first segment is looked up by name among the open forms and the
    ''' rest under each level's Controls, recursively. A split limit of 2 keeps the remainder whole.
    ''' An empty path or an unknown form gives Nothing, and a trailing backslash stops at that
    ''' level.
    ''' </summary>
    Public Shared Function GetParentByPath(ByVal value As String, Optional ByVal inSpace As Control = Nothing) As Control
        If Len(value) = 0 Then Return Nothing
        Dim Path() As String = Split(value, "\", 2)
        If inSpace Is Nothing Then
            Dim frm = open_forms()(Path(0))
            If frm Is Nothing Then Return Nothing
            If Path.GetUpperBound(0) = 0 OrElse Len(Path(1)) = 0 Then Return frm
            Return GetParentByPath(Path(1), frm)
        End If

        Dim CTL As Control = inSpace.Controls(Path(0))
        If Path.GetUpperBound(0) = 0 OrElse Len(Path(1)) = 0 Then Return CTL
        If CTL IsNot Nothing Then Return GetParentByPath(Path(1), CTL)
        Return Nothing
    End Function
    ''' <summary>
    ''' Refreshes the saved rectangles, then joins 14 fields with two spaces: the docked rectangle
    ''' (4 values), the floating rectangle (4), dock, z-index (-1 while floating), window state,
    ''' visibility, a base-hidden flag and the parent path.
    ''' </summary>
    Public Function GetPositionData() As String
        SaveRect()
        Dim MyFormedRect As Rectangle = GetSavedFormedRect()
        Dim MySaveRect As Rectangle = GetSavedRect()
        Dim myDock As System.Windows.Forms.DockStyle
        Dim myIndex As Integer
        Dim myState As System.Windows.Forms.FormWindowState
        Dim myVisible As Boolean = aVisible

        Dim no_need_form As Boolean = Not MyBase.Visible
        If myParent Is Nothing Then myParent = MyBase.Parent
        Dim P As String = GetParentPath(myParent)
        ' The dock saved is the one that will be restored. If RelictDockState is None, the pending
        ' drop dock is used while floating, and the current Dock otherwise.
        If RelictDockState = DockStyle.None Then
            myDock = If(IsFormed, myDockState, Dock)
        Else
            myDock = RelictDockState
        End If
        If IsFormed Then
            myIndex = -1
            myState = myform.WindowState
            myVisible = myform.Visible
        Else
            myIndex = MyBase.Parent.Controls.GetChildIndex(Me)
        End If
        Return Join(New String() {MySaveRect.Left, MySaveRect.Top, MySaveRect.Width, MySaveRect.Height, _
                                  MyFormedRect.Left, MyFormedRect.Top, MyFormedRect.Width, MyFormedRect.Height, _
                                  myDock, myIndex, myState, myVisible, no_need_form, P}, "  ")
    End Function

    Public Overrides Function ToString() As String
        Return Caption
    End Function

    ''' <summary>
    ''' Ignored in design mode or when there are fewer than 14 fields. Values are parsed with CInt
    ''' and CType, so they must be in the format GetPositionData writes.
    ''' </summary>
    Public Sub SetPositionData(ByVal value As String)
        Dim Data() As String = Split(value, "  ")
        If Data.Count > 13 AndAlso Not DesignMode Then
            MySaveRect = New Rectangle(CInt(Data(0)), CInt(Data(1)), CInt(Data(2)), CInt(Data(3)))
            MySaveFormedRect = New Rectangle(CInt(Data(4)), CInt(Data(5)), CInt(Data(6)), CInt(Data(7)))
            Dim newDock As System.Windows.Forms.DockStyle = CType(CInt(Data(8)), System.Windows.Forms.DockStyle)
            Dim newPos As Integer = CInt(Data(9))
            Dim newstate As System.Windows.Forms.FormWindowState = CInt(Data(10))
            Dim newVisibleState As Boolean = CType((Data(11)), Boolean)
            Dim noNeedForm As Boolean = CType((Data(12)), Boolean)
            Dim newParent As Control = GetParentByPath(Data(13))
            RelictDockState = newDock
            myDockState = newDock
            aVisible = newVisibleState
            ' Index -1 restores a floating window. DoFormedOn, run through IsFormed, calls
            ' SaveRect and resets the dock fields from the current state, so those values are
            ' assigned again afterwards. The window is set to Normal before positioning so the
            ' client size applies to its normal bounds.
            If newPos = -1 Then

                If MultiParent AndAlso newParent IsNot Nothing Then myParent = newParent
                MyBase.Visible = newVisibleState
                IsFormed = True
                RelictDockState = newDock
                myDockState = newDock
                MySaveRect = New Rectangle(CInt(Data(0)), CInt(Data(1)), CInt(Data(2)), CInt(Data(3)))
                If MultiParent AndAlso newParent IsNot Nothing Then myParent = newParent

                myform.WindowState = FormWindowState.Normal

                PositeFormToRect(MySaveFormedRect)
                myform.WindowState = newstate
            Else
                ' Docked: the panel moves into the saved parent if that parent differs, any window
                ' is docked back, and then dock, padding, z-order, bounds and visibility are
                ' applied.
                If newParent IsNot Nothing AndAlso Not newParent Is MyBase.Parent Then
                    newParent.Controls.Add(Me) : myParent = newParent
                End If
                IsFormed = False

                Dock = newDock
                new_Padding()

                MyBase.Parent.Controls.SetChildIndex(Me, newPos)
                Bounds = MySaveRect
                MyBase.Visible = newVisibleState
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the first registered panel with that Name, or Nothing.
    ''' </summary>
    Public Shared Function GetFlyPanelByName(ByVal Name As String) As fly_panel
        For Each item As fly_panel In instances
            If item.Name = Name Then Return item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Tab width: text width, the horizontal padding, the close glyph width and 10px, but at least
    ''' 120. For example, text 60, padding 4+4 and glyph 16 give 94, so the result is 120. close_1
    ''' must already exist.
    ''' </summary>
    Public Function GetCollapsedWidth() As Integer
        Return Math.Max(TextRenderer.MeasureText(GetText, Font).Width + 5 + MyBase.Padding.Left + MyBase.Padding.Right + close_1.Width + 5, 120)
    End Function
    ''' <summary>
    ''' Only for Fill panels. It collects every Fill fly_panel in the parent in Controls order, sets
    ''' hasTabs when any of them is another panel, and hides the others. The hiding is skipped while
    ''' this header holds mouse capture during a drag hand-off.
    ''' </summary>
    Private Sub ChechTabs(ByRef hasTabs As Boolean, ByRef vievedTabs As List(Of fly_panel))
        If Dock = DockStyle.Fill Then
            ' search for tabs 
            For Each item As Control In MyBase.Parent.Controls
                If TypeOf item Is fly_panel AndAlso item.Dock = DockStyle.Fill Then
                    If item IsNot Me Then hasTabs = True
                    vievedTabs.Add(CType(item, fly_panel))
                    If Header.Capture = False AndAlso (item IsNot Me) Then item.Visible = False
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Collapse renders a single tab at its collapsed width for use inside another panel's strip.
    ''' Otherwise it renders this panel's full header or tab strip, and returns Nothing when the
    ''' header is hidden.
    ''' </summary>
    Public Function RenderHeader(ByVal highlight As Boolean, ByVal close_highlight As Boolean, Optional ByVal Collapse As Boolean = False, Optional ByVal ToPadding As Padding = Nothing) As Bitmap
        Dim drawTabs As Boolean = False
        Dim bmp As Bitmap
        Dim hasTabs As Boolean = False
        Dim vievedTabs As New List(Of fly_panel)
        Dim width_i, height_i As Integer
        Dim new_padd As Padding = MyBase.Padding
        ' Padding.All is 0 only when all four sides are 0. Padding (0,4,0,1) reports -1 and is
        ' kept as it is.
        If new_padd.All = 0 Then new_padd = New Padding(1)
        ' The default ToPadding is Nothing, which equals Padding.Empty, so callers that pass
        ' nothing keep the computed padding.
        If ToPadding <> System.Windows.Forms.Padding.Empty Then new_padd = ToPadding
        If Collapse Then
            width_i = GetCollapsedWidth()
            height_i = header_height_normal + new_padd.Top
        Else
            width_i = Width
            height_i = header_height_normal + new_padd.Top
            ChechTabs(hasTabs, vievedTabs)
            If Header.Visible = False Then Return Nothing
        End If

        With CurrentHeaderState
            If hasTabs AndAlso Not Collapse Then
                ' The tab strip surface is reused while its size matches and is recreated only
                ' when the size changes.
                If TabsBitmap Is Nothing OrElse TabsBitmap.Width <> width_i OrElse TabsBitmap.Height <> height_i Then
                    If TabsBitmap IsNot Nothing Then TabsBitmap.Dispose()
                    TabsBitmap = New Bitmap(width_i, height_i)
                End If
                bmp = TabsBitmap
            ElseIf HeaderBitmap IsNot Nothing AndAlso HeaderBitmap.Width = width_i AndAlso HeaderBitmap.Height = height_i Then
                bmp = HeaderBitmap
                If .highlight = highlight AndAlso .close_highlight = close_highlight AndAlso (Not hasTabs Or Collapse) AndAlso .hasTabs = hasTabs Then Return bmp
                If Collapse AndAlso .highlight = highlight AndAlso .close_highlight = close_highlight Then Return bmp
            Else
                bmp = New Bitmap(width_i, height_i)
            End If


            Dim MS As Graphics = Graphics.FromImage(bmp)

            ' Tabs appear in registry order, left to right, each GetCollapsedWidth wide. A tab is
            ' hovered when the remembered X lies within it, and at a shared boundary the later tab
            ' wins. With widths 120 and 150, X 130 picks the second tab. This panel's tab is full
            ' height, and the others start 2px lower and are 3px shorter.
            If hasTabs AndAlso Not Collapse Then
                MS.Clear(MyBase.Parent.BackColor)
                Dim lastMousePoint As Integer = -10
                Dim LastLeft As Integer = 0
                Dim curentWidth As Integer
                Dim IsHightCtl, IsCloseCtl As Boolean
                IsCloseCtl = False
                lastMousePoint = LastMousePosition.X
                .hightlightpanel = Nothing
                For Each item In instances
                    If vievedTabs.Contains(item) Then
                        curentWidth = item.GetCollapsedWidth
                        IsHightCtl = lastMousePoint >= LastLeft AndAlso lastMousePoint <= LastLeft + curentWidth

                        IsCloseCtl = False
                        Dim FromRect, ToRect As Rectangle
                        If item Is Me Then
                            FromRect = New Rectangle(LastLeft, 0, curentWidth, height_i)
                        Else

                            FromRect = New Rectangle(LastLeft, 2, curentWidth, height_i - 2 - 1)

                        End If
                        ToRect = New Rectangle(Point.Empty, FromRect.Size)
                        ' Each tab is drawn by its own panel in collapsed mode, which also
                        ' refreshes that panel's own header cache.
                        MS.DrawImage(item.RenderHeader(IsHightCtl, IsCloseCtl, True, new_padd), FromRect, ToRect.X, ToRect.Y, ToRect.Width, ToRect.Height, GraphicsUnit.Pixel)
                        If IsHightCtl Then .hightlightpanel = item
                        LastLeft += curentWidth
                    End If
                Next
                ' A 1px line in HeaderColor along the bottom of the strip.
                Dim RCstroke = New Rectangle(0, height_i - 1, width_i, 1)
                Using stroke_brush As New SolidBrush(HeaderColor)
                    MS.FillRectangle(stroke_brush, RCstroke)
                End Using
            Else
                ' The flags are written back so Header_Paint's next call asks for the same state.
                IsHighlight = highlight
                IsCloseHighlight = close_highlight
                MS.Clear(MyBase.Parent.BackColor)
                Dim RectAll As Rectangle = New Rectangle(Point.Empty, bmp.Size)
                Dim FromRect, ToRect As Rectangle
                Dim CLR_Brush As Brush
                If highlight Then
                    CLR_Brush = New SolidBrush(_color.fade(BackColor, ActiveHeaderColor, -1))
                Else
                    CLR_Brush = New SolidBrush(_color.fade(BackColor, HeaderColor, -1))
                End If

                Dim header_rect = New Rectangle(0, 0, width_i, height_i)

                MS.FillRectangle(CLR_Brush, header_rect)
                CLR_Brush.Dispose()

                If Rounds_ii IsNot Nothing AndAlso myIsRounded And drawTabs Then
                    FromRect = New Rectangle(new_padd.Left - 1, new_padd.Top - 1, header_height_overwrite, header_height_overwrite)
                    FromRect.Intersect(RectAll)
                    ToRect = New Rectangle(Point.Empty, FromRect.Size)
                    MS.DrawImage(Rounds_ii, FromRect, ToRect, GraphicsUnit.Pixel)
                    FromRect = New Rectangle(width_i - new_padd.Right - 29, new_padd.Top - 1, header_height_overwrite, header_height_overwrite)
                    FromRect.Intersect(RectAll)
                    ToRect = New Rectangle(New Point(header_height_overwrite, 0), FromRect.Size)
                    MS.DrawImage(Rounds_ii, FromRect, ToRect, GraphicsUnit.Pixel)
                End If
                ' Only collapsed tabs get corners: the left and right slices of the tinted corner
                ' image are copied to the two ends.
                If Rounds_i IsNot Nothing AndAlso Collapse Then
                    FromRect = New Rectangle(0, 0, header_height_overwrite, header_height_overwrite)
                    FromRect.Intersect(RectAll)
                    ToRect = New Rectangle(Point.Empty, FromRect.Size)
                    MS.DrawImage(Rounds_i, FromRect, ToRect, GraphicsUnit.Pixel)
                    FromRect = New Rectangle(width_i - header_height_overwrite, 0, header_height_overwrite, header_height_overwrite)
                    FromRect.Intersect(RectAll)
                    ToRect = New Rectangle(New Point(header_height_overwrite, 0), FromRect.Size)
                    MS.DrawImage(Rounds_i, FromRect, ToRect, GraphicsUnit.Pixel)
                End If
                Dim img_text As String = GetText()

                Dim text_height As Single = MS.MeasureString(img_text, Font).Height
                ' Centres the text in the 26px band below the top padding. Text 15 high gives (26
                ' - 15) \ 2 = 5, plus the padding. Collapsed tabs move 1px up and 4px right.
                Dim CH As Point = New Point(4 + new_padd.Left, (header_height_normal - text_height) \ 2 + new_padd.Top)
                If Collapse Then CH.Y -= 1 : CH.X += 4
                If highlight Then
                    Using text_brush As New SolidBrush(ActiveHeaderTextColor)
                        MS.DrawString(img_text, Font, text_brush, CH)
                    End Using
                    ' The close glyph is drawn only on a highlighted full header, 21px plus the
                    ' right padding from the end. That matches the zone Header_MouseMove checks.
                    If CanClose AndAlso Collapse = False Then
                        If close_1 Is Nothing Then FlyPanel_ForeColorChanged(Me, New System.EventArgs())
                        If close_highlight Then
                            MS.DrawImageUnscaled(close_2, New Point(width_i - 21 - new_padd.Right, new_padd.Top + 2))
                        Else
                            MS.DrawImageUnscaled(close_1, New Point(width_i - 21 - new_padd.Right, new_padd.Top + 2))
                        End If

                    End If
                Else
                    Using text_brush As New SolidBrush(HeaderTextColor)
                        MS.DrawString(img_text, Font, text_brush, CH)
                    End Using
                End If
            End If
            ' Recorded for IsTabbed, checkTabsAfterFormed and the header mouse handlers.
            .hasTabs = hasTabs
            MS.Dispose()
            ' A tab strip is never returned from the header cache, because its highlight depends on
            ' the mouse position. It is redrawn on every paint.
            If hasTabs = False OrElse Collapse Then
                HeaderBitmap = bmp
                .highlight = highlight : .close_highlight = close_highlight
            End If
        End With
        Return bmp
    End Function
    ''' <summary>
    ''' Reflects the requested visibility, not what is on screen.
    ''' </summary>
    Public ReadOnly Property Hidden As Boolean
        Get
            Return Not aVisible
        End Get
    End Property
    ''' <summary>
    ''' When the panel floats and its header is already hidden, nothing changes, so the header stays
    ''' hidden inside the window.
    ''' </summary>
    Public Sub SetHeaderState(ByVal visible As Boolean, Optional ByVal overwrite As Boolean = False)
        If IsFormed And Header.Visible = False Then Exit Sub

        If [visible] Then
            ' Showing the header moves undocked children down by the header height plus the top
            ' padding so they stay below it. An auto-hide header is not shown here.
            If (Not Header.Visible Or overwrite) AndAlso Not DesignMode Then
                SuspendLayout()
                If Not mAvtoHideHeader Then
                    Header.Visible = True
                    For Each ct As Control In Controls
                        If ct.Dock = DockStyle.None Then ct.Top += Header.Height + MyBase.Padding.Top
                    Next
                End If

                ResumeLayout()
            End If
        ElseIf Header.Visible OrElse overwrite Then
            Dim diff As Integer = MyBase.Padding.Top
            SuspendLayout()
            If Not DesignMode Then
                Header.Visible = False
                If Not mAvtoHideHeader Then
                    For Each ct As Control In Controls
                        If ct.Dock = DockStyle.None Then ct.Top -= Header.Height + diff
                    Next
                End If
            End If

            ResumeLayout()
        End If
    End Sub

    ''' <summary>
    ''' For a docked Fill panel it also brings this panel to the front and runs ChechTabs, which
    ''' hides the sibling tabs.
    ''' </summary>
    Public Sub Display()

        Visible = True
        If Not IsFormed AndAlso Me.Dock = DockStyle.Fill Then
            BringToFront()
            Dim hasTabs As Boolean = False, vievedTabs As New List(Of fly_panel)
            ChechTabs(hasTabs, vievedTabs)
        End If

        If Focusing Then Focus()
    End Sub
    Public ReadOnly Property IsTabbed() As Boolean
        Get
            Return CurrentHeaderState.hasTabs
        End Get
    End Property
    ''' <summary>
    ''' True when this Fill panel has Fill fly_panel siblings and the lowest child index among them,
    ''' which makes it frontmost. With own index 0 and a sibling at 2, the minimum becomes 1 and the
    ''' result is True. With own index 3 and a sibling at 1, it is False.
    ''' </summary>
    Public ReadOnly Property TopTabbed As Boolean
        Get
            If Dock = DockStyle.Fill Then
                Dim hasTabs As Boolean = False, minIndex As Integer = MyBase.Parent.Controls.GetChildIndex(Me) + 1
                For Each item As Control In MyBase.Parent.Controls
                    If TypeOf item Is fly_panel AndAlso item.Dock = DockStyle.Fill AndAlso item IsNot Me Then
                        hasTabs = True
                        minIndex = Math.Min(MyBase.Parent.Controls.GetChildIndex(item), minIndex)
                    End If
                Next
                Return hasTabs AndAlso MyBase.Parent.Controls.GetChildIndex(Me) < minIndex
            Else
                Return False
            End If

        End Get
    End Property
    ''' <summary>
    ''' Shows the header when the mouse is within a 100x20 area at the panel's top-left corner.
    ''' </summary>
    Private Sub TOPLEFT_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TOPLEFT.MouseMove
        Dim RC As New Rectangle(PointToScreen(Point.Empty), New Size(100, 20))
        Dim absmov As Point = TOPLEFT.PointToScreen(e.Location)
        If RC.Contains(absmov) Then ShowHeader()
    End Sub
    ''' <summary>
    ''' Runs only when it is called through a fly_panel reference. It also re-links the auto-show
    ''' control.
    ''' </summary>
    Public Overloads Sub ResumeLayout()
        MyBase.ResumeLayout()
        DoLinkAutoShow()
    End Sub
    ''' <summary>
    ''' For a docked panel with an auto-hidden header, the deepest control at (5,5) inside the panel
    ''' becomes TOPLEFT. The Header itself is excluded. In every other case the link is cleared.
    ''' </summary>
    Private Sub DoLinkAutoShow()
        If AvtoHideHeader AndAlso MyBase.Parent IsNot Nothing AndAlso Not IsFormed Then
            Dim p As Point = PointToScreen(Point.Empty)
            p.Offset(5, 5)
            Dim c = GetAtomChildAtPoint(Me, p)

            If c IsNot Nothing AndAlso c IsNot Header Then
                TOPLEFT = c
            Else
                TOPLEFT = Nothing
            End If
        Else
            TOPLEFT = Nothing
        End If
    End Sub

    Private Sub FlyPanel_ControlRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlRemoved
        DoLinkAutoShow()
    End Sub
    ''' <summary>
    ''' Floating window that hosts one panel. It reports moves to the panel through callbacks, snaps
    ''' to the edges of the working area, turns minimize into docking back, hides instead of closing
    ''' when the user closes it, and forwards keys to the panel.
    ''' </summary>
    Public Class form : Inherits System.Windows.Forms.Form

        ''' <summary>
        ''' Back-reference to the hosted panel, set by DoFormedOn. It shadows Control.Parent within
        ''' this class.
        ''' </summary>
        Public Parent As fly_panel
        Public Declare Function GetCursorPos Lib "user32" (ByRef lpPoint As Point) As Integer
        Private mcb As MovingCallBack
        Private mecb As MovingCallBack

        Public Sub registerMovingCallBack(ByVal clbk As MovingCallBack)
            mcb = clbk
        End Sub
        Public Sub registerMovingEndCallBack(ByVal clbk As MovingCallBack)
            mecb = clbk
        End Sub
        Delegate Sub MovingCallBack(ByRef sender As form, ByRef MousePoint As Point, ByRef FormRect As Rectangle)

        ''' <summary>
        ''' ismove is set once a move message arrives, so the end callback fires only after an
        ''' actual move. lngX and lngY hold the cursor's offset inside the window.
        ''' </summary>
        Private ismove As Boolean = False
        Private lngX As Integer
        Private lngY As Integer

        ''' <summary>
        ''' Snap distance in pixels to an edge of the working area.
        ''' </summary>
        Private Const lngSize As Integer = 23

        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            ' For the message DoMoveForm sends, the grab offset is recorded if the window fits
            ' inside its screen's working area. Otherwise -1008 marks the offset as unknown, which
            ' turns off the offset correction and snapping.
            If m.Msg = &HA1 Then
                If m.WParam = New IntPtr(2) Then

                    Dim pt As Point
                    GetCursorPos(pt)
                    Dim RC = Bounds
                    Dim WA = Screen.GetWorkingArea(RC.GetCenter())
                    If RC.Width < WA.Width And RC.Height < WA.Height Then
                        lngX = pt.X - RC.Left
                        lngY = pt.Y - RC.Top
                    Else
                        lngX = -1008
                    End If

                End If
            ElseIf m.Msg = &H216 Then 'WM_MOVING
                ismove = True
                Dim pt As Point
                GetCursorPos(pt)

                Dim mew As _RECT = CType(m.GetLParam(GetType(_RECT)), _RECT)
                Dim NewRect = New Rectangle(mew.Left, mew.Top, mew.Right - mew.Left, mew.Bottom - mew.Top)
                Dim OldRect = Bounds
                Dim OldScreen = Screen.GetWorkingArea(NewRect.GetCenter())
                If lngX <> -1008 Then


                    Dim Xs = NewRect.Left + (pt.X - NewRect.Left - lngX)
                    Dim Ys = NewRect.Top + (pt.Y - NewRect.Top - lngY)
                    Dim XD = NewRect.Right - NewRect.Left
                    Dim YD = NewRect.Bottom - NewRect.Top

                    If Xs + XD >= OldScreen.Right - lngSize And Xs + XD <= OldScreen.Right + lngSize Then
                        Xs = OldScreen.Right - XD
                    ElseIf Xs >= OldScreen.Left - lngSize And Xs <= OldScreen.Left + lngSize Then
                        Xs = OldScreen.Left
                    End If


                    If Ys + YD >= OldScreen.Bottom - lngSize And Ys + YD <= OldScreen.Bottom + lngSize Then
                        Ys = OldScreen.Bottom - YD
                    ElseIf Ys >= OldScreen.Top - lngSize And Ys <= OldScreen.Top + lngSize Then
                        Ys = OldScreen.Top
                    End If

                    Dim RC = New Rectangle(Xs, Ys, XD, YD)
                    If mcb IsNot Nothing Then mcb(Me, pt, RC)

                    System.Runtime.InteropServices.Marshal.StructureToPtr(New _RECT With {.Left = RC.Left, .Top = RC.Top, .Right = RC.Right, .Bottom = RC.Bottom}, m.LParam, True)
                ElseIf NewRect.Width <> OldScreen.Width And NewRect.Height <> OldScreen.Height Then
                    lngX = pt.X - NewRect.Left
                    lngY = pt.Y - NewRect.Top
                End If

            ElseIf m.Msg = &H232 Then
                'WM_EXITSIZEMOVE = &H232
                If mecb IsNot Nothing AndAlso ismove Then
                    Dim pt As Point
                    GetCursorPos(pt)
                    mecb(Me, pt, Bounds)
                End If
                ismove = False


            ElseIf m.Msg = &H112 Then
                ' WM_SYSCOMMAND = &H112
                If m.WParam = New IntPtr(&HF020) Then
                    ' SC_MINIMIZE = &HF020
                    Parent.IsFormed = False
                    m.WParam = IntPtr.Zero
                End If

            End If



            MyBase.WndProc(m)
        End Sub


        Private Sub InitializeComponent()
            Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fly_panel))
            Me.SuspendLayout()
            '
            'form
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.Icon = CType(resources.GetObject("flyPanelIcon"), System.Drawing.Icon)
            Me.Name = "FlyPanel.Form"
            Me.ShowIcon = True
            Me.Text = "FlyPanel.Form"
            Me.ResumeLayout(False)

        End Sub


        ''' <summary>
        ''' KeyPreview sends keys pressed in child controls to this form's key handlers, which pass
        ''' them on to the panel.
        ''' </summary>
        Public Sub New()

            ' Этот вызов является обязательным для конструктора форм Windows Forms.
            InitializeComponent()

            ' Добавьте все инициализирующие действия после вызова InitializeComponent().
            KeyPreview = True
        End Sub
        ''' <summary>
        ''' If the owner form is closing, the window detaches from it and closes. If the user closes
        ''' it, the close is cancelled and the window is only hidden, so the panel stays inside it.
        ''' </summary>
        Private Sub Form_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
            If e.CloseReason = CloseReason.FormOwnerClosing Then
                Owner = Nothing
                e.Cancel = False
            ElseIf e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
                Hide()
            End If
        End Sub
#Region "Control-Save Key Comb"
        Private components As System.ComponentModel.IContainer
        ''' <summary>
        ''' Errors raised by the base Dispose are caught and discarded.
        ''' </summary>
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing AndAlso components IsNot Nothing Then
                    components.Dispose()
                End If
            Finally
                Try
                    MyBase.Dispose(disposing)
                Catch ex As Exception

                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Raises the panel's own KeyDown, so handlers attached to the panel also get keys pressed
        ''' in its floating window.
        ''' </summary>
        Private Sub Form_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

            Parent.OnKeyDown(e)

        End Sub

        Private Sub Form_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

            Parent.OnKeyUp(e)
        End Sub

        ''' <summary>
        ''' Every move of the window calls set_form_bounds from the imported form extensions.
        ''' </summary>
        Private Sub Form_LocationChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.LocationChanged
            Me.set_form_bounds()
        End Sub

#End Region


    End Class

End Class
