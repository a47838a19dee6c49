''' <summary>
''' Draws a clickable on-screen keyboard where each key, and each combination of held keys plus a
''' final key, can carry an action_script, and saves or restores those assignments as text.
''' LoadKeyboard parses a layout text into KeyElement entries and measures the layout in key units.
''' Resize turns those units into a pixel size per unit and centring offsets. Paint walks the keys
''' row by row, and PrintKey stores each key's hit rectangle in RC, which MouseMove and MouseClick
''' then test, so nothing is clickable before the first paint. Keys pressed while the control has
''' focus are tracked in DownKey; a click with keys held finds or creates a ComboAction through
''' GetCombo and raises ComboClicked, otherwise KeyClicked. Keyboard, DownKey and Combos are shared
''' by painting, input handling and the GetActions/SetActions text format.
''' </summary>
Public Class keyboard
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Implemented outside this control; GetString gives the script text written by GetActions,
    ''' HasData decides whether a key or combo is coloured, saved or given a tooltip, Color is its
    ''' fill and Comment its tooltip text.
    ''' </summary>
    Public Interface action_script
        Function GetString() As String
        Property HasData As Boolean
        Property Color() As System.Drawing.Color
        Property Comment As String
    End Interface

#Region "Keys layout"
    ''' <summary>
    ''' Parallel to AllButtons_names: a layout or saved name is found in the names array and the key
    ''' code at the same index is used, so both arrays must keep the same order.
    ''' </summary>
    Private Shared AllButtons() As Keys = {Keys.Escape, Keys.F1, Keys.F2, Keys.F3, Keys.F4, Keys.F5, Keys.F6, Keys.F7, Keys.F8, Keys.F9, Keys.F10, Keys.F11, Keys.F12,
        Keys.Snapshot, Keys.Scroll, Keys.Pause,
        Keys.Oemtilde, Keys.D1, Keys.D2, Keys.D3, Keys.D4, Keys.D5, Keys.D6, Keys.D7, Keys.D8, Keys.D9, Keys.D0, Keys.OemMinus, Keys.Oemplus, Keys.Back,
        Keys.Insert, Keys.Home, Keys.Prior, Keys.NumLock, Keys.Divide, Keys.Multiply, Keys.Subtract,
        Keys.Tab, Keys.Q, Keys.W, Keys.E, Keys.R, Keys.T, Keys.Y, Keys.U, Keys.I, Keys.O, Keys.P, Keys.OemOpenBrackets, Keys.OemCloseBrackets, Keys.OemPipe,
        Keys.Delete, Keys.End, Keys.Next, Keys.NumPad7, Keys.NumPad8, Keys.NumPad9, Keys.Add,
        Keys.Capital, Keys.A, Keys.S, Keys.D, Keys.F, Keys.G, Keys.H, Keys.J, Keys.K, Keys.L, Keys.OemSemicolon, Keys.OemQuotes, Keys.Enter,
        Keys.NumPad4, Keys.NumPad5, Keys.NumPad6,
        Keys.ShiftKey, Keys.Z, Keys.X, Keys.C, Keys.V, Keys.B, Keys.N, Keys.M, Keys.Oemcomma, Keys.OemPeriod, Keys.OemQuestion, Keys.ShiftKey, Keys.Up,
        Keys.NumPad1, Keys.NumPad2, Keys.NumPad3,
        Keys.ControlKey, Keys.LWin, Keys.Menu, Keys.Space, Keys.RWin, Keys.Apps, Keys.ControlKey, Keys.Left, Keys.Down, Keys.Right, Keys.NumPad0, Keys.Decimal}
    ''' <summary>
    ''' Shift and Control appear twice; IndexOf returns the first of each, which maps to the same
    ''' key code either way.
    ''' </summary>
    Private Shared AllButtons_names() As String = {"Esc", "F1", "F2", "F3", "F4", "F5", "F6", "F7", "F8", "F9", "F10", "F11", "F12", "Print Screen", "Scroll", "Pause",
              "~", "1", "2", "3", "4", "5", "6", "7", "8", "9", "0", "-", "+", "Backspace", "Insert", "Home", "Page Up", "Num Lock", "/", "*", "Num -",
              "Tab", "Q", "W", "E", "R", "T", "Y", "U", "I", "O", "P", "[", "]", "\", "Delete", "End", "Page Down", "NumPad7", "NumPad8", "NumPad9", "Num +",
              "Caps Lock", "A", "S", "D", "F", "G", "H", "J", "K", "L", ";", "'", "Enter", "NumPad4", "NumPad5", "NumPad6", "Shift", "Z", "X", "C", "V", "B", "N", "M", "<", ">", "?", "Shift", "Up",
              "NumPad1", "NumPad2", "NumPad3", "Control", "LWin", "Alt", "Space", "RWin", "Apps", "Control", "Left", "Down", "Right", "NumPad0", "Decimal"}
#End Region


    ''' <summary>
    ''' Width, Height, AfterSpace and DownSpace are in layout units that Resize scales to pixels;
    ''' AfterSpace is the gap after the key in its row, DownSpace extra height below it, and NewLine
    ''' ends the row.
    ''' </summary>
    Public Class KeyElement
        ''' <summary>
        ''' Full pixel cell of the key, written by PrintKey on every paint and used for mouse hit
        ''' tests, so it stays empty until the control has painted once.
        ''' </summary>
        Public RC As Rectangle

        Public ReadOnly KeyCode As Keys
        Public Action As action_script
        Public ReadOnly Width As Single
        Public ReadOnly Height As Single
        Public ReadOnly AfterSpace, DownSpace As Single
        Public ReadOnly Name As String
        Public ReadOnly NewLine As Boolean
        ''' <summary>
        ''' Disabled keys are drawn shaded and ignored by hover and clicks; LoadKeyboard sets it for
        ''' a second key with an existing code and for a fixed set of keys.
        ''' </summary>
        Public Disable As Boolean = False

        Sub New(ByVal vbKey As Keys, ByVal Name As String, ByVal Width As Single, ByVal Height As Single, ByVal AfterSpace As Single, ByVal DownSpace As Single, ByVal IsNewLine As Boolean)
            KeyCode = vbKey
            Me.Name = Name
            Me.Width = Width
            Me.Height = Height
            Me.AfterSpace = AfterSpace
            Me.DownSpace = DownSpace
            Me.NewLine = IsNewLine
        End Sub
    End Class

    ''' <summary>
    ''' An action bound to a set of held keys plus one final key; GetCombo compares ListOfKeys
    ''' without regard to order.
    ''' </summary>
    Public Class ComboAction
        Public ListOfKeys As New List(Of KeyElement)
        Public FinalKey As KeyElement
        Public Action As action_script
        ''' <summary>
        ''' Held Control and Shift with final key A give [Control + Shift] + "A".
        ''' </summary>
        Function Name()
            Dim l(ListOfKeys.Count - 1) As String
            For i = 0 To ListOfKeys.Count - 1
                l(i) = ListOfKeys(i).Name
            Next
            Return "[" & Join(l, " + ") & "] + """ & FinalKey.Name & """"
        End Function
        ''' <summary>
        ''' AddRange copies the array's elements, so later changes to the caller's list, such as
        ''' DownKey, do not alter the combo.
        ''' </summary>
        Sub New(ByVal Keys() As KeyElement, ByVal FinalKey As KeyElement)
            Me.FinalKey = FinalKey
            Me.ListOfKeys.AddRange(Keys)
        End Sub
    End Class

    ''' <summary>
    ''' Keyed by key code; a second key whose code is already present is stored under that code plus
    ''' 4096.
    ''' </summary>
    Public Keyboard As New Dictionary(Of Keys, KeyElement)
    Private HoveredButton As KeyElement
    Private WidthOfButton, HeightOfButton As Integer
    Private KeyboardWidth, KeyboardHeight As Single
    Private OffsetX, OffsetY As Integer
    ''' <summary>
    ''' Keys physically held while the control has focus, in press order; emptied on KeyUp, lost
    ''' focus and visibility change.
    ''' </summary>
    Public DownKey As New List(Of KeyElement)
    Public Combos As New List(Of ComboAction)
    Private LastMousePosition As Point

    Event KeyClicked(ByVal source As Object, ByVal key As KeyElement)
    Event ComboClicked(ByVal source As Object, ByVal combo As ComboAction)
    ''' <summary>
    ''' SetActions passes the Action field itself ByRef, so a handler can build an action_script
    ''' from the script text and assign it in place.
    ''' </summary>
    Event ActionFactoryQuery(ByVal source As Object, ByRef action As action_script, ByVal data As String)

    ''' <summary>
    ''' ARGB value for the overlay drawn on hovered and held keys.
    ''' </summary>
    Public Const KeyHover As Integer = 822083583

    ''' <summary>
    ''' Only keys in the loaded layout are tracked, each added once even while auto-repeat fires;
    ''' SuppressKeyPress stops the KeyPress that would follow.
    ''' </summary>
    Private Sub ButtonsManager_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If Keyboard.ContainsKey(e.KeyCode) Then
            Dim btn As KeyElement = Keyboard(e.KeyCode)
            If Not DownKey.Contains(btn) Then
                DownKey.Add(btn)
                Refresh()
            End If
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub ButtonsManager_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If Keyboard.ContainsKey(e.KeyCode) Then
            Dim btn As KeyElement = Keyboard(e.KeyCode)
            If DownKey.Contains(btn) Then
                DownKey.Remove(btn)
            End If
            Refresh()
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Double buffering with AllPaintingInWmPaint avoids flicker from the frequent Refresh calls. A
    ''' layout loaded by the host beforehand is kept; only an empty control falls back to the
    ''' resource layout.
    ''' </summary>
    Private Sub ButtonsManager_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, False)
        Me.UpdateStyles()
        If Keyboard.Count = 0 Then LoadKeyboard(My.Resources.Keyboard1)
    End Sub

    ''' <summary>
    ''' Each line not starting with # holds a quoted key name then comma-separated numbers. For a
    ''' line such as "Esc",1,1,0.5,0 the text after the last quote splits into five fields, the
    ''' first empty; fields 1 to 4 become width, height, after-space and down-space, and a sixth
    ''' field of any value marks the row end. Other field counts and unknown names skip the line.
    ''' </summary>
    Public Sub LoadKeyboard(ByVal KeyboardLayout As String)
        Dim KeysDef() As String = Split(KeyboardLayout, vbCrLf)
        Keyboard.Clear()
        For Each line In KeysDef
            line = Trim(line)
            If Mid(line, 1, 1) <> "#" Then
                ' The name is what crop_from_brackets returns for quote delimiters; a blank result
                ' skips the line.
                Dim name As String = core.extensions._string.crop_from_brackets(line, """", """")
                If Len(Trim(name)) > 0 Then
                    Dim i = InStrRev(line, """")
                    Dim res() As String = Split(Mid(line, i + 1), ",")
                    Dim newline As Boolean
                    If res.Count = 5 Then
                        newline = False
                    ElseIf res.Count = 6 Then
                        newline = True
                    Else
                        Continue For
                    End If

                    Dim keyIndex = Array.IndexOf(AllButtons_names, name)
                    If keyIndex < 0 Then Continue For
                    ' Skips a name whose index has no matching entry in AllButtons.
                    If keyIndex >= AllButtons.Count Then Continue For
                    Dim key As New KeyElement(AllButtons(keyIndex), name, Val(res(1)), Val(res(2)), Val(res(3)), Val(res(4)), newline)
                    ' Happens for the second Shift and Control entries; that copy is kept for
                    ' drawing but disabled.
                    If Keyboard.ContainsKey(key.KeyCode) Then
                        Keyboard.Add(key.KeyCode + 4096, key)
                        key.Disable = True
                    Else
                        Keyboard(key.KeyCode) = key
                    End If


                    ' The following Combinational Keys are blocking my program:
                    ' [1] ALT+F4
                    ' [2] CTRL+ESC
                    ' Use suggesion here: http://stackoverflow.com/questions/16187194/alt-f4-gets-trapped-in-keydown-event-in-c-sharp
                    Select Case key.KeyCode
                        ' These keys are shown shaded and cannot be hovered or clicked.
                        Case Keys.Tab, Keys.Left, Keys.Up, Keys.Right, Keys.Down, Keys.Snapshot, Keys.Apps
                            key.Disable = True
                    End Select

                End If
            End If
        Next

        ' Same walk as Paint, in units: x sums width plus after-space across a row, y keeps the
        ' row's tallest height plus down-space, and each NewLine adds y to the total. Two keys of
        ' width 1 with after-space 0.5 and 0, height 1 and down-space 0.5, give a row width of 2.5
        ' and height 1.5.
        Dim x As Single = 0, y As Single = 0, maxAll As Single = 0, maxNew As Single = 0
        For Each kvp In Keyboard
            Dim key As KeyElement = kvp.Value
            x += key.Width + key.AfterSpace
            maxNew = Math.Max(maxNew, x)
            y = Math.Max(y, key.Height + key.DownSpace)
            If key.NewLine Then
                maxAll += y
                x = 0 : y = 0
            End If
        Next
        ' Adds the last row, which may lack a NewLine.
        maxAll += y
        KeyboardHeight = maxAll
        KeyboardWidth = maxNew
    End Sub

    ''' <summary>
    ''' Held keys are cleared because KeyUp for keys released elsewhere never reaches this control.
    ''' </summary>
    Private Sub ButtonsManager_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        ToolTip1.Hide(Me)
        DownKey.Clear()
    End Sub

    ''' <summary>
    ''' Matches a combo with the same final key object and the same number of held keys, each of lst
    ''' found in its list, so order does not matter. With no match, createNew adds and returns a
    ''' combo built from a copy of lst; otherwise Nothing is returned.
    ''' </summary>
    Public Function GetCombo(ByVal lst As List(Of KeyElement), ByVal finalKey As KeyElement, Optional ByVal createNew As Boolean = False) As ComboAction
        For Each combo In Combos
            If finalKey Is combo.FinalKey AndAlso lst.Count = combo.ListOfKeys.Count Then
                Dim addThis As Boolean = False
                For Each k In lst
                    If Not combo.ListOfKeys.Contains(k) Then addThis = True : Exit For
                Next
                If Not addThis Then Return combo
            End If
        Next
        If createNew Then
            Dim newcbo As New ComboAction(lst.ToArray, finalKey)
            Combos.Add(newcbo)
            Return newcbo
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Hit tests use the RC rectangles from the last paint and handle only the first enabled key
    ''' hit. With keys held, clicking one of them does nothing and any other key gets or creates the
    ''' combo of held keys plus that key; with none held the key itself is reported.
    ''' </summary>
    Private Sub ButtonsManager_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        For Each kvp In Keyboard
            Dim key = kvp.Value
            If key.RC.Contains(e.Location) AndAlso Not key.Disable Then
                If DownKey.Count > 0 Then
                    If DownKey.Contains(key) Then Continue For
                    Dim cb As ComboAction = GetCombo(DownKey, key, True)
                    RaiseEvent ComboClicked(sender, cb)
                    Refresh()
                Else
                    RaiseEvent KeyClicked(sender, key)
                    Refresh()
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Hovering an enabled key takes focus so KeyDown and KeyUp, and so held modifiers, reach the
    ''' control; the repaint happens only when the hovered key changes.
    ''' </summary>
    Private Sub ButtonsManager_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        LastMousePosition = e.Location
        For Each kvp In Keyboard
            Dim key = kvp.Value
            If key.RC.Contains(e.Location) AndAlso Not key.Disable Then
                If Not Me.Focused Then Me.Focus()
                If HoveredButton IsNot key Then HoveredButton = key : Refresh()
                Exit Sub
            End If
        Next
        If HoveredButton IsNot Nothing Then HoveredButton = Nothing : Refresh()
    End Sub

    ''' <summary>
    ''' Starts at the centring offsets; atx advances by each key's scaled width plus after-space,
    ''' and a NewLine moves down by the row's tallest scaled height. Single results stored into
    ''' Integer round each position.
    ''' </summary>
    Private Sub ButtonsManager_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim atx As Integer = OffsetX, aty As Integer = OffsetY, CurrentAreaHeight As Integer
        For Each kvp In Keyboard
            PrintKey(e.Graphics, kvp.Value, atx, aty)
            atx += (kvp.Value.Width + kvp.Value.AfterSpace) * WidthOfButton
            CurrentAreaHeight = Math.Max(CurrentAreaHeight, (kvp.Value.Height + kvp.Value.DownSpace) * HeightOfButton)
            If kvp.Value.NewLine Then atx = OffsetX : aty += CurrentAreaHeight : CurrentAreaHeight = 0
        Next

        ' Shows the hovered key's action comment, or with keys held the comment of the combo it
        ' would complete, just below its cell.
        ToolTip1.Hide(Me)
        If HoveredButton IsNot Nothing Then
            If DownKey.Count = 0 Then
                If HoveredButton.Action IsNot Nothing AndAlso HoveredButton.Action.HasData Then
                    ToolTip1.Show(HoveredButton.Action.Comment, Me, HoveredButton.RC.Left, HoveredButton.RC.Bottom - 5)
                End If
            Else
                Dim c As ComboAction = GetCombo(DownKey, HoveredButton, False)
                If c IsNot Nothing AndAlso c.Action IsNot Nothing AndAlso c.Action.HasData Then
                    ToolTip1.Show(c.Action.Comment, Me, HoveredButton.RC.Left, HoveredButton.RC.Bottom - 5)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Callers check the action first, so this normally returns the action's own colour.
    ''' </summary>
    Private Function GetColorForAction(ByVal Action As action_script) As Color
        If Action Is Nothing Then
            Return Color.FromArgb(40, Color.Black)
        Else
            Return Action.Color
        End If
    End Function

    ''' <summary>
    ''' Records the full cell in Key.RC, then draws in a box shrunk 3 pixels per side and moved 3 up
    ''' and left. Layers in order: disabled shade, action or combo colour, hover overlay, held
    ''' overlay, border, then the name inset another 3 pixels.
    ''' </summary>
    Private Sub PrintKey(ByVal g As Graphics, ByVal Key As KeyElement, ByVal AtX As Integer, ByVal AtY As Integer)
        If Key Is Nothing Then Exit Sub
        Dim rc As New Rectangle(AtX, AtY, Key.Width * WidthOfButton, Key.Height * HeightOfButton)
        Key.RC = rc
        rc.Inflate(-3, -3)
        rc.Offset(-3, -3)
        If Key.Disable Then
            Using b As New SolidBrush(Color.FromArgb(&H30000000))
                g.FillRectangle(b, rc)
            End Using
        End If
        ' No action colours in the designer. With keys held, each key shows the colour of the
        ' combo it would complete rather than its own action.
        If Not DesignMode Then
            If DownKey.Count = 0 Then
                If Key.Action IsNot Nothing AndAlso Key.Action.HasData Then
                    Using b As New SolidBrush(GetColorForAction(Key.Action))
                        g.FillRectangle(b, rc)
                    End Using
                End If
            Else
                Dim c As ComboAction = GetCombo(DownKey, Key, False)
                If c IsNot Nothing AndAlso c.Action IsNot Nothing AndAlso c.Action.HasData Then
                    Using b As New SolidBrush(GetColorForAction(c.Action))
                        g.FillRectangle(b, rc)
                    End Using
                End If
            End If
        End If
        If HoveredButton Is Key Then
            Using b As New SolidBrush(Color.FromArgb(KeyHover))
                g.FillRectangle(b, rc)
            End Using
        End If
        If DownKey.Contains(Key) Then
            Using b As New SolidBrush(Color.FromArgb(KeyHover))
                g.FillRectangle(b, rc)
            End Using
        End If
        g.DrawRectangle(Pens.Black, rc)
        Dim flags As TextFormatFlags = TextFormatFlags.EndEllipsis Or TextFormatFlags.WordBreak Or TextFormatFlags.NoPrefix
        rc.Inflate(-3, -3)
        TextRenderer.DrawText(g, Key.Name, Me.Font, rc, Color.Black, flags)
    End Sub

    ''' <summary>
    ''' Resize can arrive before Load, so an empty keyboard is loaded first.
    ''' </summary>
    Private Sub ButtonsManager_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If Keyboard.Count = 0 Then ButtonsManager_Load(Me, Nothing)
        ' Reserves a twentieth of each side, floors pixels per unit, uses the smaller for both so
        ' keys keep their proportions, then centres. For 500 x 200 pixels and a 23 x 6.5 unit
        ' layout: 475/23 gives 20, 190/6.5 gives 29, both become 20, OffsetX is (500-460)/2 = 20,
        ' OffsetY (200-130)/2 = 35.
        Dim xPadding As Integer = Me.Bounds.Width \ 20, yPadding As Integer = Me.Bounds.Height \ 20
        If KeyboardWidth > 0 AndAlso KeyboardHeight > 0 Then
            WidthOfButton = Math.Floor((Me.Bounds.Width - xPadding) / KeyboardWidth)
            HeightOfButton = Math.Floor((Me.Bounds.Height - yPadding) / KeyboardHeight)
            If HeightOfButton > WidthOfButton Then
                HeightOfButton = WidthOfButton
            Else
                WidthOfButton = HeightOfButton
            End If
            OffsetX = (Me.Width - KeyboardWidth * WidthOfButton) / 2
            OffsetY = (Me.Height - KeyboardHeight * HeightOfButton) / 2
        End If
        Refresh()
    End Sub

    ''' <summary>
    ''' Writes Key:"name" or Combo:final|held1|held2, each followed by the script on the next lines,
    ''' with entries joined by blank lines. Keys and combos without an Action are skipped.
    ''' </summary>
    Public Function GetActions() As String
        ' Sized for every key and combo, then trimmed to the i entries with data; with none, ReDim
        ' to -1 leaves an empty array and an empty string is returned.
        Dim result(Keyboard.Count + Combos.Count - 1) As String
        Dim i As Integer = 0
        For Each kvp In Keyboard
            If kvp.Value.Action IsNot Nothing AndAlso kvp.Value.Action.HasData Then
                result(i) += "Key:""" & kvp.Value.Name & """" & vbCrLf & kvp.Value.Action.GetString()
                i += 1
            End If
        Next
        For Each combo In Combos
            If combo.Action IsNot Nothing AndAlso combo.Action.HasData Then
                Dim l(combo.ListOfKeys.Count - 1) As String
                For j = 0 To l.GetUpperBound(0)
                    l(j) = combo.ListOfKeys(j).Name
                Next
                ' For example Combo:A|Control|Shift, final key first.
                result(i) += "Combo:" & combo.FinalKey.Name & "|" & Join(l, "|") & vbCrLf & combo.Action.GetString
                i += 1
            End If
        Next
        ReDim Preserve result(i - 1)
        Return Join(result, vbCrLf & vbCrLf)
    End Function

    ''' <summary>
    ''' Reverses GetActions: entries split on blank lines, the first line is the header and the
    ''' rest, kept whole by the Split limit of 2, is the script text. Unresolved key names skip the
    ''' entry; unknown held keys of a combo are dropped.
    ''' </summary>
    Public Sub SetActions(ByVal v As String)
        Dim lines() As String = Split(v, vbCrLf & vbCrLf)
        For Each line In lines
            Dim parts() As String = Split(line, vbCrLf, 2)
            Dim keyMeta() As String = Split(parts(0), ":")
            Dim keyButtons() As String
            Select Case keyMeta(0)
                Case "Key"
                    Dim kbtn As KeyElement
                    If Keyboard.TryGetValue(GetKeyCodeFromName(core.extensions._string.crop_from_brackets(keyMeta(1), """", """")), kbtn) Then
                        RaiseEvent ActionFactoryQuery(Me, kbtn.Action, parts(1))
                    End If
                Case "Combo"
                    keyButtons = Split(keyMeta(1), "|")
                    Dim finalKey As KeyElement
                    If Keyboard.TryGetValue(GetKeyCodeFromName(keyButtons(0)), finalKey) Then
                        Dim list As New List(Of KeyElement)
                        Dim kbtn As KeyElement
                        For i = 1 To keyButtons.GetUpperBound(0)
                            If Keyboard.TryGetValue(GetKeyCodeFromName(keyButtons(i)), kbtn) Then
                                list.Add(kbtn)
                            End If
                        Next
                        ' createNew guarantees the combo exists so the handler can fill its
                        ' Action.
                        Dim combo As ComboAction = GetCombo(list, finalKey, True)
                        If combo IsNot Nothing Then
                            RaiseEvent ActionFactoryQuery(Me, combo.Action, parts(1))
                        End If
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' An unknown name gives index -1; the out-of-range error is caught and Keys.None returned,
    ''' which no layout key uses, so lookups fail.
    ''' </summary>
    Private Function GetKeyCodeFromName(ByVal Name As String) As Keys
        Try
            Return AllButtons(Array.IndexOf(AllButtons_names, Name))
        Catch
            Return Keys.None
        End Try
    End Function

    ''' <summary>
    ''' With held key codes, KeyCode is the final key and codes not in the layout are dropped; no
    ''' matching combo gives Nothing, not the key's own action. Without held keys the key's own
    ''' action is returned.
    ''' </summary>
    Public Function GetAction(ByVal KeyCode As Keys, Optional ByVal combosKeys As List(Of Keys) = Nothing) As action_script
        Dim kbtn As KeyElement
        If Keyboard.TryGetValue(KeyCode, kbtn) Then
            If combosKeys IsNot Nothing AndAlso combosKeys.Count > 0 Then
                Dim list As New List(Of KeyElement)
                Dim finalKey As KeyElement = kbtn
                For Each keyc In combosKeys
                    If Keyboard.TryGetValue(keyc, kbtn) Then
                        list.Add(kbtn)
                    End If
                Next
                Dim combo As ComboAction = GetCombo(list, finalKey, False)
                If combo IsNot Nothing Then Return combo.Action
                Return Nothing
            End If
            Return kbtn.Action
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Held keys are forgotten whenever the control is shown or hidden.
    ''' </summary>
    Private Sub ButtonsManager_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        DownKey.Clear()
    End Sub
End Class
