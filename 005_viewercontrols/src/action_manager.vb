' Collects named actions with optional key combinations and fires them from the keyboard events of
' the controls registered with it. add indexes each action by name and by the last key of its
' combination, and records every key used so that preview_key_down can claim those keys. key_down
' fires single keys and modifier-plus-key combinations when the final key goes down. key_up
' compares the full list of held keys, in press order, with the combinations that end in the
' released key. The pressed-key list and a suppression flag are shared by all registered controls
' and are reset when the sending control changes or focus is lost.
Imports System.Windows.Forms
Imports core.extensions._array
Imports System.Linq

''' <summary>
''' Класс, в который можно обьединить все действия подобного рода, чтобы потом раздавать их кнопкам, меню и активировать их по клавишам
''' </summary>
Public Class action_manager
   ''' <summary>
   ''' Cache from key code to display name, built on the first call from the two parallel
   ''' std_keyboard arrays; later edits of the public code array do not reach it.
   ''' </summary>
   Private Shared key_to_name As Dictionary(Of Integer, String)
   Private Shared Function get_key_name(kk As Keys) As String
      If key_to_name Is Nothing Then
         key_to_name = New Dictionary(Of Integer, String)
         ' ShiftKey and ControlKey appear twice in the code table with the same name, so the
         ' repeated write stores the same value.
         For i = 0 To std_keyboard_codes.Length - 1
            key_to_name(std_keyboard_codes(i)) = std_keyboard_code_names(i)
         Next
      End If
      Dim res As String = Nothing
      ' Keys missing from the table fall back to the enum name, e.g. Keys.F13 gives "F13".
      If Not key_to_name.TryGetValue(kk, res) Then
         res = kk.ToString
      End If
      Return res
   End Function
   Private Shared Function get_key_names(kk As Keys()) As String()
      ' An empty input has an upper bound of -1 and yields an empty result.
      Dim res(kk.GetUpperBound(0)) As String
      For i = 0 To kk.GetUpperBound(0)
         res(i) = get_key_name(kk(i))
      Next

      Return res
   End Function
   ''' <summary>
   ''' The name at each index of std_keyboard_code_names belongs to the code at the same index, so
   ''' both arrays must keep the same length and order.
   ''' </summary>
   Public Shared std_keyboard_codes() As Keys = {Keys.Escape, Keys.F1, Keys.F2, Keys.F3, Keys.F4, Keys.F5, Keys.F6, Keys.F7, Keys.F8, Keys.F9, Keys.F10, Keys.F11, Keys.F12, Keys.PrintScreen, Keys.Scroll,
                                               Keys.Pause, Keys.Oemtilde, Keys.D1, Keys.D2, Keys.D3, Keys.D4, Keys.D5, Keys.D6, Keys.D7, Keys.D8, Keys.D9, Keys.D0, Keys.OemMinus, Keys.Oemplus,
                                                Keys.Back, Keys.Insert, Keys.Home, Keys.PageUp, Keys.NumLock, Keys.Divide, Keys.Multiply, Keys.Subtract, Keys.Tab, Keys.Q, Keys.W, Keys.E, Keys.R,
                                                Keys.T, Keys.Y, Keys.U, Keys.I, Keys.O, Keys.P, Keys.OemOpenBrackets, Keys.OemCloseBrackets, Keys.OemPipe, Keys.Delete, Keys.End, Keys.PageDown,
                                                 Keys.NumPad7, Keys.NumPad8, Keys.NumPad9, Keys.Add, Keys.CapsLock, Keys.A, Keys.S, Keys.D, Keys.F, Keys.G, Keys.H, Keys.J, Keys.K, Keys.L, Keys.Oem1,
                                                  Keys.OemQuotes, Keys.Enter, Keys.NumPad4, Keys.NumPad5, Keys.NumPad6, Keys.ShiftKey, Keys.Z, Keys.X, Keys.C, Keys.V, Keys.B, Keys.N, Keys.M, Keys.Oemcomma,
                                                   Keys.OemPeriod, Keys.OemQuestion, Keys.ShiftKey, Keys.Up, Keys.NumPad1, Keys.NumPad2, Keys.NumPad3, Keys.ControlKey, Keys.LWin, Keys.Menu, Keys.Space,
                                                   Keys.RWin, Keys.Apps, Keys.ControlKey, Keys.Left, Keys.Down, Keys.Right, Keys.NumPad0, Keys.Decimal}
   Private Shared std_keyboard_code_names() As String = {"Esc", "F1", "F2", "F3", "F4", "F5", "F6", "F7", "F8", "F9", "F10", "F11", "F12", "Print Screen", "Scroll",
                                               "Pause", "~", "1", "2", "3", "4", "5", "6", "7", "8", "9", "0", "-", "+",
                                                "Backspace", "Insert", "Home", "Page Up", "Num Lock", "/", "*", "Num -", "Tab", "Q", "W", "E", "R",
                                                "T", "Y", "U", "I", "O", "P", "[", "]", "\", "Delete", "End", "Page Down",
                                                 "NumPad7", "NumPad8", "NumPad9", "Num +", "Caps Lock", "A", "S", "D", "F", "G", "H", "J", "K", "L", ";",
                                                  "'", "Enter", "NumPad4", "NumPad5", "NumPad6", "Shift", "Z", "X", "C", "V", "B", "N", "M", "<",
                                                   ">", "?", "Shift", "Up", "NumPad1", "NumPad2", "NumPad3", "Ctrl", "LWin", "Alt", "Space",
                                                   "RWin", "Apps", "Ctrl", "Left", "Down", "Right", "NumPad0", "Decimal"}

   ''' <summary>
   ''' Each group lists the generic modifier flag first; key_compress and is_func_key_present use
   ''' that first entry to stand for the group, so left, right and generic variants count as the
   ''' same modifier.
   ''' </summary>
   Private Shared kkeys_alts() As Keys = {Keys.Alt, Keys.LMenu, Keys.RMenu, Keys.Menu}
   Private Shared kkeys_controls() As Keys = {Keys.Control, Keys.ControlKey, Keys.LControlKey, Keys.RControlKey}
   Private Shared kkeys_shifts() As Keys = {Keys.Shift, Keys.LShiftKey, Keys.RShiftKey, Keys.ShiftKey}
   Private Shared kkeys()() As Keys = {kkeys_alts, kkeys_controls, kkeys_shifts}
   ''' <summary>
   ''' All twelve modifier values; key_down accepts a combination only if every key before its final
   ''' one is in this set.
   ''' </summary>
   Private Shared func_keys() As Keys = kkeys_alts.Concat(kkeys_controls).Concat(kkeys_shifts).ToArray
   ''' <summary>
   ''' Действие, которое можно производить из разных частей программы
   ''' </summary>
   Public Class simple_action
      ''' <summary>
      ''' Имя, по которому можно определить действие
      ''' </summary>
      Public ReadOnly name As String
      ''' <summary>
      ''' Собственно действие
      ''' </summary>
      Public ReadOnly action As EventHandler
      ''' <summary>
      ''' Клавиши, которые активируют действие
      ''' </summary>
      Public ReadOnly activate_keys() As Keys
      ''' <summary>
      ''' Комбинации клавиш, которые нажимаються для активации действия, в человеческом виде. Если клавиши активации нет, то Nothing
      ''' </summary>
      Public Function key_combination() As String
         If Not activate_keys Is Nothing AndAlso activate_keys.Length > 0 Then
            ' Each key name gets a box prefix, e.g. {ControlKey, S} gives "◻Ctrl + ◻S".
            Return "◻" & Join(get_key_names(activate_keys), " + ◻")
         Else
            Return Nothing
         End If
      End Function
      ''' <summary>
      ''' Описание действия
      ''' </summary>
      Public description As String
      ''' <summary>
      ''' Аргумент, который будет передаваться при вызове
      ''' </summary>
      Public args As EventArgs
      Public Sub New(name As String, action As EventHandler, activate_keys As Keys())
         Me.name = name
         Me.action = action
         Me.activate_keys = activate_keys
      End Sub
      ''' <summary>
      ''' Вызов самой операции
      ''' </summary>
      Public Sub invoke(sender As Object)
         ' args stays Nothing unless given to register_action or set directly.
         action.Invoke(sender, args)
      End Sub
   End Class
   ''' <summary>
   ''' The first action registered under a name wins.
   ''' </summary>
   Private _actions As New Dictionary(Of String, simple_action)
   ''' <summary>
   ''' Maps the final key of each combination to every action ending with it; this is the only
   ''' lookup key_down and key_up use.
   ''' </summary>
   Private _last_key As New Dictionary(Of Integer, List(Of simple_action))
   ''' <summary>
   ''' Every key that appears in any combination, consulted by preview_key_down.
   ''' </summary>
   Private _action_key_bag As New HashSet(Of Integer)
   Public Function register_action(name As String, action As EventHandler, default_activate_keys() As Keys, Optional description As String = Nothing, Optional action_event_args As EventArgs = Nothing) As simple_action
      Dim act As New simple_action(name, action, default_activate_keys)
      act.description = description
      act.args = action_event_args
      add(act)
      Return act
   End Function
   Public Sub add(act As simple_action)
      ' A later action with a taken name cannot be reached through item, yet its keys are still
      ' indexed below, so it can still fire.
      If Not _actions.ContainsKey(act.name) Then _actions(act.name) = act
      If Not act.activate_keys Is Nothing AndAlso act.activate_keys.Count > 0 Then
         Dim last_key = act.activate_keys.Last
         Dim lsta As List(Of simple_action) = Nothing
         If Not _last_key.TryGetValue(last_key, lsta) Then
            lsta = New List(Of simple_action)
            lsta.Add(act)
            _last_key(last_key) = lsta
         Else
            lsta.Add(act)
         End If
         For Each kp In act.activate_keys
            _action_key_bag.Add(kp)
         Next
      End If
   End Sub
   Default Public ReadOnly Property item(name As String) As simple_action
      Get
         Dim res As simple_action = Nothing
         _actions.TryGetValue(name, res)
         Return res
      End Get
   End Property
   Public Sub register_sender(ctl As Control)
      AddHandler ctl.PreviewKeyDown, AddressOf preview_key_down
      AddHandler ctl.KeyDown, AddressOf key_down
      AddHandler ctl.KeyUp, AddressOf key_up
      AddHandler ctl.LostFocus, AddressOf lost_focus
   End Sub
   Public Sub unregister_sender(ctl As Control)
      RemoveHandler ctl.PreviewKeyDown, AddressOf preview_key_down
      RemoveHandler ctl.KeyDown, AddressOf key_down
      RemoveHandler ctl.KeyUp, AddressOf key_up
      RemoveHandler ctl.LostFocus, AddressOf lost_focus
   End Sub
   Private Sub preview_key_down(sender As Object, e As PreviewKeyDownEventArgs)
      ' Keys such as arrows and Tab are normally used for dialog navigation; marking them as input
      ' keys lets KeyDown and KeyUp reach this class for any key used in a combination.
      If _action_key_bag.Contains(e.KeyCode) Then e.IsInputKey = True
   End Sub
   ''' <summary>
   ''' Keys currently held, in press order, as seen from last_sender.
   ''' </summary>
   Private lst_key_down As New List(Of Keys)
   Private suppress_key_up As Boolean = False
   Private last_sender As Object
   Private Sub check_sender(sender As Object)
      ' Events from another control start a fresh list, so keys held in one control do not join a
      ' combination in another.
      If last_sender IsNot sender Then
         lst_key_down.Clear()
         last_sender = sender
      End If
   End Sub
   Private Sub key_down(sender As Object, e As KeyEventArgs)
      check_sender(sender)

      Dim lsta As List(Of simple_action) = Nothing
      If _last_key.TryGetValue(e.KeyCode, lsta) Then
         ' Fast path only when exactly one action ends with this key and it is a one-key action;
         ' if several actions share the key, a one-key action among them is matched in key_up
         ' instead.
         If lsta.Count = 1 AndAlso lsta(0).activate_keys.Count = 1 AndAlso lsta(0).activate_keys(0) = e.KeyCode Then
            lsta(0).invoke(sender)
            e.SuppressKeyPress = True
            lst_key_down.Clear()
            Exit Sub
         End If
         For Each act In lsta
            ' Fires when every key before the final one is a modifier and the held modifiers match
            ' exactly, e.g. {ControlKey, S} fires on Ctrl+S but not on Ctrl+Shift+S. The loop does
            ' not stop, so all matching actions fire.
            If (act.activate_keys.Count = 2 AndAlso act.activate_keys(1) = e.KeyCode AndAlso is_func_key_present({act.activate_keys(0)}, e)) OrElse
               (act.activate_keys.Count = 3 AndAlso act.activate_keys(2) = e.KeyCode AndAlso is_func_key_present({act.activate_keys(0), act.activate_keys(1)}, e)) Then
               act.invoke(sender)
               e.SuppressKeyPress = True
               ' Stops key_up from running the same combination again. It is cleared when a key
               ' outside func_keys is released or focus is lost, so letting go of the modifiers
               ' afterwards keeps it set.
               suppress_key_up = True
               lst_key_down.Clear()
            End If
         Next
      End If
      ' The fast path exits before this, so its key is never recorded and key_up cannot fire it
      ' again.
      If Not lst_key_down.Contains(e.KeyCode) Then
         lst_key_down.Add(e.KeyCode)
      End If
   End Sub

   Private Shared Function is_key_present(kkey As Keys, e As KeyEventArgs) As Boolean
      Select Case kkey
         ' Modifiers are read from the event's modifier flags, since KeyCode holds the final,
         ' non-modifier key.
         Case Keys.Menu, Keys.LMenu, Keys.RMenu, Keys.Alt
            Return e.Alt
         Case Keys.ControlKey, Keys.LControlKey, Keys.RControlKey, Keys.Control
            Return e.Control
         Case Keys.ShiftKey, Keys.LShiftKey, Keys.RShiftKey, Keys.Shift
            Return e.Shift
         Case Else
            Return e.KeyCode = kkey
      End Select
   End Function

   Private Shared Function is_func_key_present(kkey() As Keys, e As KeyEventArgs) As Boolean
      ' Any non-modifier key fails at once. For each of the three groups, the modifier must be
      ' held when contains_someone_of finds a key of that group in the combination, and must be up
      ' otherwise.
      If kkey.Any(Function(k) Not func_keys.Contains(k)) Then Return False
      Dim res((kkeys.GetUpperBound(0))) As Boolean
      For i = 0 To kkeys.GetUpperBound(0)
         If kkey.contains_someone_of(kkeys(i)) Then
            res(i) = is_key_present(kkeys(i).First, e)
         Else
            res(i) = Not is_key_present(kkeys(i).First, e)
         End If
      Next
      ' All three group checks must pass for True.
      Dim f As Boolean = res.Contains(False)
      Return Not f
   End Function
   Private Sub key_up(sender As Object, e As KeyEventArgs)

      check_sender(sender)
      ' Release handles what key_down skips, such as one-key actions that share a final key, and
      ' combinations whose earlier keys are not modifiers. The released key must still be in the
      ' pressed list.
      If Not suppress_key_up AndAlso lst_key_down.Contains(e.KeyCode) Then
         Dim lst1 As List(Of simple_action) = Nothing
         If _last_key.TryGetValue(e.KeyCode, lst1) Then
            Dim arr() As Keys = lst_key_down.ToArray
            For Each act In lst1
               ' The pressed list must equal the whole combination in the same order, e.g.
               ' pressing A then B and releasing B fires {A, B} but not {B, A}; only the first
               ' matching action fires.
               If compare_arrays(arr, act.activate_keys) = 0 Then
                  act.invoke(sender)
                  e.SuppressKeyPress = True
                  Exit For
               End If
            Next
         End If
      End If
      ' Every release removes its key, so if a modifier is released first, a later release of the
      ' other key no longer matches.
      lst_key_down.Remove(e.KeyCode)
      ' The suppression flag survives releases of modifiers alone.
      If Not func_keys.Contains(e.KeyCode) Then suppress_key_up = False
   End Sub
   Private Sub lost_focus(sender As Object, e As EventArgs)
      ' Held keys are dropped because their KeyUp events may go to another control.
      lst_key_down.Clear()
      suppress_key_up = False
   End Sub
   Private Shared Function compare_arrays(arr1() As Keys, arr2() As Keys) As Integer
      ' Only a result of 0 is used by key_up. A Nothing or empty first array gives -1, so it never
      ' matches.
      If arr1 Is Nothing Then
         Return -1
      ElseIf arr2 Is Nothing Then
         Return 1
      End If
      If arr1.Length = 0 Then
         Return -1
      ElseIf arr2.Length = 0 Then
         Return 1
      End If
      Dim res As Integer = arr1.Length.CompareTo(arr2.Length)
      ' A nonzero Integer converts to True, so any length difference ends the comparison.
      If res Then
         Return res
      Else
         For i = 0 To arr1.Length - 1
            ' Compressed keys compare equal across modifier variants, e.g. ControlKey and Control
            ' both become Keys.Control.
            res = kkey_compare(arr1(i), arr2(i))
            If res Then Return res
         Next
      End If
      Return 0
   End Function
   Private Shared Function kkey_compare(k1 As Keys, k2 As Keys) As Integer
      Return key_compress(k1).CompareTo(key_compress(k2))
   End Function
   Private Shared Function key_compress(k1 As Keys) As Keys
      ' Maps any modifier variant to the first entry of its group, e.g. RShiftKey gives
      ' Keys.Shift; other keys are returned unchanged.
      For Each row In kkeys
         If row.Contains(k1) Then
            Return row.First
         End If
      Next
      Return k1
   End Function
End Class
