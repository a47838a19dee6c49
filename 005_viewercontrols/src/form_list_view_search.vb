' Provides a floating search box over a list_view that moves the list's cursor to the next or
' previous element whose files match typed text. A button click or Enter queues SearchOne on the
' thread pool. SearchOne calls ProcessSearch from the list's current cursor and marshals the
' WaitBox and cursor updates back to the UI thread with BeginInvoke. Name searches match file
' names with the VB Like operator; the other mode matches against selected file properties through
' IsHave. Successful name searches are also stored in a shared, de-duplicated search history that
' fills the combo box each time the form is shown.
Imports viewer_core
Imports core.extensions

Public Class form_list_view_search
    Public list As list_view
    Shared Sub New()
        viewer_controls_globals.ensure_loaded()
    End Sub
    Private Sub Search_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        ' Keeps keyboard input in the search combo box whenever the form is reactivated.
        Me.SearchText.Focus()
    End Sub
    Private Sub Search_GotFocus(sender As Object, e As System.EventArgs) Handles Me.GotFocus
        Me.SearchText.Focus()
    End Sub
    Private Sub Search_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Enter searches forward and Shift+Enter searches backward. SuppressKeyPress stops the key
        ' from reaching the focused combo box.
        If e.KeyCode = Keys.Enter Then
            If e.Shift Then
                Me.GO_back.PerformClick()
            Else
                Me.GO_forward.PerformClick()
            End If
            e.SuppressKeyPress = True
        End If
        ' Escape hides the form instead of closing it, so it can be shown again with its state
        ' kept, and returns focus to the list.
        If e.KeyCode = Keys.Escape Then
            Me.Hide()
            Me.list.Focus()
        End If
    End Sub
    Private Sub Search_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Me.StartPosition = FormStartPosition.Manual
        ' Places the form near the list's top-right corner. For example, a list at screen
        ' (100,200) with width 800 and a form width of 300 gives X = 100+800-300-25 = 575 and Y =
        ' 175.
        Dim pos = Me.list.PointToScreen(Point.Empty)
        pos.X = pos.X + (Me.list.Width - Me.Width - 25)
        pos.Y = pos.Y - 25
        Me.Location = pos
    End Sub
    Private Sub Search_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        ' Stretches the WaitBox over the whole client area so it covers the inputs while a search
        ' runs.
        Me.WaitBox.SetBounds(0, 0, Me.ClientSize.Width, Me.ClientSize.Height)
    End Sub
    Private Sub Search_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
        FillSearchVariants(SearchText.Items)
        Me.SearchText.Focus()
    End Sub
    Private Sub WhereRule_TextChanged(sender As Object, e As System.EventArgs)
        Me.SearchText.Focus()
    End Sub
    Private Sub GO_Forward_ButtonClick(sender As System.Object, e As System.EventArgs) Handles GO_forward.Click
        ' The object array is unpacked by the SearchOne(Object) overload, which reads the element
        ' count: two elements mean forward, and the second element chooses name-only search.
        Threading.ThreadPool.QueueUserWorkItem(AddressOf SearchOne, New Object() {Me.SearchText.Text, Me.InNames.CheckState = System.Windows.Forms.CheckState.Checked})
        If Me.InNames.CheckState = CheckState.Checked Then
            StoreSearchVariant(Trim(SearchText.Text))
        End If
    End Sub
    ''' <summary>
    ''' Adapts the thread-pool callback signature. A plain string, or an array of 1 to 3 elements,
    ''' maps to text, OnlyNames and back, and any missing value takes its default.
    ''' </summary>
    Sub SearchOne(Params As Object)
        '****************************************
        If TypeOf Params Is String Then
            SearchOne(CStr(Params), True, False)
        Else
            If TypeOf Params Is System.Array Then
                Dim p = CType(Params, Object())
                Select Case p.Count
                    Case 1 : SearchOne(CStr(p(0)), True, False)
                    Case 2 : SearchOne(CStr(p(0)), CBool(p(1)), False)
                    Case 3 : SearchOne(CStr(p(0)), CBool(p(1)), CBool(p(2)))
                End Select
            End If
        End If
    End Sub
    Public Sub SearchOne(Text As String, Optional OnlyNames As Boolean = True, Optional back As Boolean = False)
        ' THREADED ONLY
        '****************************************
        Me.WaitBox.BeginInvoke(Sub() Me.WaitBox.Visible = True)
        ' Searches in the requested direction first. If nothing is found, it searches the opposite
        ' direction from the same start, so a match on either side is reached. A sound plays only
        ' when neither direction finds one.
        Dim ss = ProcessSearch(Me.list.current_cursor().element, Text, OnlyNames, back)
        If ss IsNot Nothing Then
            Me.list.BeginInvoke(Sub() Me.list.try_show_cursor(ss))
        Else
            ss = ProcessSearch(Me.list.current_cursor().element, Text, OnlyNames, Not back)
            If ss IsNot Nothing Then
                Me.list.BeginInvoke(Sub() Me.list.try_show_cursor(ss))
            Else
                System.Media.SystemSounds.Exclamation.Play()
            End If
        End If
        Me.WaitBox.BeginInvoke(Sub() Me.WaitBox.Visible = False)
    End Sub
    Public Shared Function PrepareSearchString(S As String) As String
        ' Builds a Like pattern: spaces become wildcards, and [ and # are bracketed so they match
        ' literally. For example, "red car#1" becomes "*red*car[#]1*".
        Return "*" & Replace(Replace(Replace(S, "[", "[[]"), "#", "[#]"), " ", "*") & "*"
    End Function
    Public Shared Function PrepareSearchString(S() As String) As String()
        '****************************************
        Dim result() As String
        For Each i In S
            result.push(PrepareSearchString(i))
        Next
        Return result
    End Function
    Public Function ProcessSearch(StartPosition As viewer_core.queue.store.element, Text As String, Optional OnlyNames As Boolean = True, Optional back As Boolean = False) As viewer_core.queue.store.element
        '****************************************
        Dim Txt As String = Trim(Text)
        ' Blank or whitespace-only text never matches anything.
        If Len(Txt) = 0 Then Return Nothing
        Dim SS As String = PrepareSearchString(Txt)
        Dim P As viewer_core.queue.store.element = StartPosition
        ' Steps one element at a time away from the start. The start element itself is never
        ' tested. The loop ends when the queue returns no further element.
        Do
            Dim p_arr As List(Of viewer_core.queue.store.element)
            If back Then
                p_arr = Me.list.queue.previous_items(P, 1, False)
            Else
                p_arr = Me.list.queue.next_items(P, 1, False)
            End If
            If p_arr Is Nothing OrElse p_arr.Count = 0 Then
                Exit Do
            End If
            P = p_arr.First
            ' An element matches as soon as any one of its files matches.
            For Each itm In P.items
                If OnlyNames Then
                    If itm.file_info.name Like SS Then Return P
                Else
                    If IsHave(itm, {SS}) Then Return P
                End If
            Next
        Loop
        Return Nothing
    End Function
    Public Shared Sub FillSearchVariants(CTL As ComboBox.ObjectCollection)
        '****************************************
        If viewer_controls_globals.settings.search_history IsNot Nothing Then
            ' Existing items are replaced only when a history exists; otherwise the list is left
            ' as it is.
            CTL.Clear()
            For Each i As String In viewer_controls_globals.settings.search_history
                CTL.Add(i)
            Next
        End If
    End Sub
    Public Shared Sub StoreSearchVariant(value As String)
        '****************************************
        If String.IsNullOrWhiteSpace(value) Then Exit Sub
        ' The new value goes first, followed by older entries, with at most 40 kept. Entries equal
        ' to the value ignoring case, and blank entries, are dropped. For example, history
        ' {"cat","Dog"} with value "dog" gives {"dog","cat"}.
        Dim Result As New Specialized.StringCollection
        Result.Add(value)
        If viewer_controls_globals.settings.search_history IsNot Nothing Then
            Dim C As Integer = 0
            While Result.Count < 40
                If C >= viewer_controls_globals.settings.search_history.Count Then Exit While
                Dim nextv As String = viewer_controls_globals.settings.search_history.Item(C)
                If StrComp(nextv, value, CompareMethod.Text) <> 0 Then
                    If Not String.IsNullOrWhiteSpace(nextv) Then
                        Result.Add(nextv)
                    End If
                End If
                C += 1
            End While
        End If
        viewer_controls_globals.settings.search_history = Result
    End Sub
    Public Shared Function IsHave(ss As viewer_core.file, SearchStrings() As String) As Boolean
        '****************************************
        Dim Result(SearchStrings.GetUpperBound(0)) As Boolean
        For Each i In viewer_core.properties.common.VIEWER_SHOWD_EXIF
            Dim PV As Object
            If ss.properties.try_get_value(i, PV) Then
                IsHave_proc(Result, i, PV, SearchStrings)
            End If
            If Array.IndexOf(Result, False) < 0 Then Return True
        Next
        Return False
    End Function
    Private Shared Sub IsHave_proc(ByRef Result() As Boolean, PropName As String, PropValue As Object, SearchStrings() As String)
        '****************************************
        Dim pvalue As String
        If System.Linq.Enumerable.Count(Split(PropName, ".", 2)) = 2 Then
            pvalue = PropName & " " & pvalue & " " & PropValue
        Else
            ' Matching runs against "name value" text, so a pattern can hit either the property
            ' name or its value.
            pvalue = PropName & " " & PropValue
        End If
        ' A property marks only the first pattern it matches, then stops.
        For i = 0 To SearchStrings.GetUpperBound(0)
            If pvalue Like SearchStrings(i) Then
                Result(i) = True
                Exit Sub
            End If
        Next
    End Sub
    Private Sub GO_Back_Click(sender As Object, e As EventArgs) Handles GO_back.Click
        ' The third element, True, makes SearchOne search backward.
        Threading.ThreadPool.QueueUserWorkItem(AddressOf SearchOne, New Object() {Me.SearchText.Text, Me.InNames.CheckState = System.Windows.Forms.CheckState.Checked, True})
        If Me.InNames.CheckState = CheckState.Checked Then
            StoreSearchVariant(Trim(Me.SearchText.Text))
        End If
    End Sub
    Private Sub SearchText_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles SearchText.KeyDown
    End Sub
    Private Sub InNames_Click(sender As Object, e As EventArgs) Handles InNames.Click
        ' InNames and InAll act as an exclusive pair: clicking either one checks it and clears the
        ' other.
        InNames.CheckState = CheckState.Checked
        InAll.CheckState = CheckState.Unchecked
    End Sub
    Private Sub InAll_Click(sender As Object, e As EventArgs) Handles InAll.Click
        InNames.CheckState = CheckState.Unchecked
        InAll.CheckState = CheckState.Checked
    End Sub
End Class
