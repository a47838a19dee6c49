' Runs a modal filter dialog over a list_view: two check boxes enable file-name and parameter
' entry, and Apply pushes the entered terms to the front of their persisted history lists. The
' combo boxes are refilled from those histories each time the form loads or is shown. The shared
' constructor loads the viewer globals before any instance touches the settings. The list field
' must be set before TrySetupFilter, because its form becomes the dialog's owner. The nested Data
' class turns the raw text into prepared match strings and tells whether two filters match the
' same way.
Imports System.Collections.Specialized
Imports core.extensions

Friend Class form_list_view_filter
    Inherits System.Windows.Forms.Form
    Public list As list_view
    '==========================================================================
    Shared Sub New()
        viewer_controls_globals.ensure_loaded()
    End Sub
    Public Sub New()
        InitializeComponent()
    End Sub
    '==========================================================================
    Private Sub Filter_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        FillFilterVariants(Param1.Items)
    End Sub
    ''' <summary>
    ''' Blocks until a handler hides the form; hiding ends ShowDialog without discarding the
    ''' instance.
    ''' </summary>
    Public Sub TrySetupFilter()
        Me.ShowDialog(list.FindForm())
    End Sub
    Private Sub Filter_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown
        If e.KeyCode = Keys.Escape Then Me.Hide()
    End Sub
    Private Sub Filter_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        form_list_view_search.FillSearchVariants(FileName.Items)
    End Sub
    Private Sub Apply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Apply.Click
        If CheckBox1.Checked OrElse CheckBox2.Checked Then
            ' The blank check covers all three fields together, not only the field of the checked
            ' box. Param1 alone is enough to get past it even when only CheckBox2 is checked.
            If Len(Trim(Param1.Text)) > 0 OrElse Len(Trim(FileName.Text)) > 0 OrElse Len(Trim(Params.Text)) > 0 Then
                If CheckBox2.Checked Then
                    Dim FileNameData = Trim(FileName.Text)
                    form_list_view_search.StoreSearchVariant(Trim(FileName.Text))
                End If
                If CheckBox1.Checked Then
                    Dim ParamData = String.Concat(Trim(Param1.Text), vbNewLine, Trim(Params.Text))
                    StoreFilterVariant(Trim(Param1.Text))
                End If
            End If
        End If
        Me.Hide()
    End Sub
    Private Sub Off_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Off.Click
        Me.Hide()
    End Sub
    Private Sub CheckBox2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox2.CheckedChanged
        FileName.Enabled = CheckBox2.Checked
    End Sub
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        Params.Enabled = CheckBox1.Checked
        Param1.Enabled = CheckBox1.Checked
    End Sub
    ''' <summary>
    ''' Enter in the parameter box acts as the Apply button.
    ''' </summary>
    Private Sub Param1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Param1.KeyDown
        If e.KeyCode = Keys.Enter Then
            Apply.PerformClick()
        End If
    End Sub
    Private Sub Param1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Param1.KeyPress
    End Sub
    ''' <summary>
    ''' When no history exists yet, the existing items are left in place rather than cleared.
    ''' </summary>
    Public Shared Sub FillFilterVariants(ByVal CTL As ComboBox.ObjectCollection)
        If viewer_controls_globals.settings.filter_history IsNot Nothing Then
            CTL.Clear()
            For Each item In viewer_controls_globals.settings.filter_history
                CTL.Add(item)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Builds a new list that starts with the value and then copies old entries, skipping blanks
    ''' and case-insensitive duplicates, for at most 40 entries. Example: value "b" over
    ''' ["a","B",""] gives ["b","a"].
    ''' </summary>
    Public Shared Sub StoreFilterVariant(ByVal value As String)
        If Not String.IsNullOrWhiteSpace(value) Then
            Dim filter_history = New StringCollection()
            filter_history.Add(value)
            If viewer_controls_globals.settings.filter_history IsNot Nothing Then
                Dim i = 0
                While (filter_history.Count < 40)
                    If i >= viewer_controls_globals.settings.filter_history.Count Then Exit While
                    Dim s = viewer_controls_globals.settings.filter_history(i)
                    If Not (StrComp(s, value, CompareMethod.Text) = 0) AndAlso
                       Not String.IsNullOrWhiteSpace(s) Then
                        filter_history.Add(s)
                    End If
                    i += 1
                End While
            End If
            viewer_controls_globals.settings.filter_history = filter_history
        End If
    End Sub
    '==========================================================================
    Friend Class Data
        Public ReadOnly FileNameMatch As String
        Public ReadOnly ParamMatch() As String
        ''' <summary>
        ''' Blank inputs leave the matching field Nothing. Param is split on vbNewLine, so one
        ''' filter can hold several match lines and blank lines are dropped.
        ''' </summary>
        Sub New(ByVal FileName As String, ByVal Param As String)
            If Len(Trim(FileName)) > 0 Then
                FileNameMatch = form_list_view_search.PrepareSearchString(Trim(FileName))
            End If
            If Len(Trim(Param)) > 0 Then
                For Each p In Split(Param, vbNewLine)
                    If Len(Trim(p)) > 0 Then
                        ParamMatch.push(form_list_view_search.PrepareSearchString(Trim(p)))
                    End If
                Next
            End If
        End Sub
        ''' <summary>
        ''' VB string &lt;&gt; treats Nothing and "" as equal. ParamMatch counts as equal only when
        ''' both sides are Nothing, or when both have the same prepared strings in the same order.
        ''' </summary>
        Public Function IsEqvivalent(ByVal Data As form_list_view_filter.Data) As Boolean
            If Data Is Me Then Return True
            If Data.FileNameMatch <> FileNameMatch Then Return False
            If Data.ParamMatch Is Nothing OrElse ParamMatch Is Nothing Then Return Data.ParamMatch Is ParamMatch
            If Data.ParamMatch.Count <> ParamMatch.Count Then Return False
            For i = ParamMatch.GetLowerBound(0) To ParamMatch.GetUpperBound(0)
                If Data.ParamMatch(i) <> ParamMatch(i) Then Return False
            Next
            Return True
        End Function
    End Class
End Class
