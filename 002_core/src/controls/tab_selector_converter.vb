' Turns a fill-docked TabControl on the same parent into a row of buttons plus one panel per tab
' page, with the buttons switching which panel is shown. OnParentChanged builds everything once
' the selector is placed on a parent at runtime. It moves each page's content into a panel through
' convert_tab_to_panel, adds one cloned button per page whose Tag points at that panel, and then
' removes the TabControl. A click goes through tab_button_click to select_tab, which reads the
' panels back via tab_enumerator to hide every panel except the chosen one.
Namespace controls
Public Class tab_selector_converter
    ''' <summary>
    ''' Buttons in tab page order; each Tag holds the panel it shows, and tab_enumerator reads the
    ''' panels back from here.
    ''' </summary>
    Dim tab_button_list As New List(Of button)
    Public Sub New()
        Me.InitializeComponent()
    End Sub
    Private Sub tab_button_click(ByVal sender As Object, ByVal e As EventArgs)
        ' Only buttons whose Tag is a Control are handled, so other senders do nothing.
        If TypeOf sender Is button AndAlso TypeOf CType(sender, button).Tag Is Control Then
            Dim selected_button As button = CType(sender, button)


            'deselect all buttons except of current
            For Each button__ In Me.Controls
                ' Every child of this control is cast to button, so the selector is expected to
                ' contain only the generated buttons.
                If Not button__ Is selected_button Then
                    CType(button__, button).checked = False
                End If
            Next

            ' The panel is switched first, then the clicked button is marked checked after all the
            ' others were unchecked.
            Select_Tab(selected_button.Tag)
            selected_button.checked = True
        End If
    End Sub

    Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
        ' Conversion runs only at runtime with a parent, so the designer keeps showing the
        ' original TabControl.
        If Not Me.Parent Is Nothing AndAlso Not Me.DesignMode Then
            Dim tab_control As TabControl = Nothing
            For Each control As Control In Me.Parent.Controls
                ' Only the first TabControl that fills the parent is converted; others are left in
                ' place.
                If TypeOf control Is TabControl AndAlso control.Dock = DockStyle.Fill Then
                    tab_control = CType(control, TabControl)
                    Exit For
                End If
            Next

            ' Without a fill-docked TabControl, the selector hides itself and changes nothing on
            ' the parent.
            If tab_control Is Nothing Then
                Me.Visible = False
                MyBase.OnParentChanged(e)
                Exit Sub
            End If

            'procesing
            Me.Controls.Clear()
            ' Clearing both the child controls and the list lets a later parent change rebuild the
            ' buttons from scratch.
            tab_button_list.Clear()
            For Each tab_page As TabPage In tab_control.TabPages
                ' Each button is a clone of selection_base and takes the Name and Text of its tab
                ' page.
                Dim base_button As button = selection_base.clone
                Me.Controls.Add(base_button)
                base_button.Margin = New Padding(0)
                base_button.Name = tab_page.Name
                base_button.Text = tab_page.Text

                'Create tab body
                Dim panel As Control = convert_tab_to_panel(tab_page)
                ' The panel becomes a sibling of the selector on the parent, not a child of the
                ' selector.
                Me.Parent.Controls.Add(panel)
                base_button.Tag = panel
                ' The tab page padding is added on top of whatever padding the panel already has.
                panel.Padding += tab_page.Padding

                AddHandler base_button.Click, AddressOf Me.tab_button_click

                base_button.Visible = True

                tab_button_list.Add(base_button)
            Next

            ' Selects the first page right away, so its panel is visible once conversion ends.
            Me.tab_button_click(tab_button_list.First, Nothing)

            ' The TabControl is removed only after every page's content has been moved out of it.
            Me.Parent.Controls.Remove(tab_control)

            Dim tips_lines As New List(Of String)
            If Not String.IsNullOrEmpty(Me.Parent.Text) Then
                tips_lines.Add(Me.Parent.Text)
            ElseIf Not String.IsNullOrEmpty(Me.Parent.Name) Then
                tips_lines.Add(Me.Parent.Name)
            End If

            MyBase.OnParentChanged(e)
        Else
            MyBase.OnParentChanged(e)
        End If
    End Sub

    Private Function convert_tab_to_panel(ByVal tab As System.Windows.Forms.TabPage) As Control
        ' A single control is reused directly as the tab body and docked to fill.
        If tab.Controls.Count = 1 Then
            Dim ctrl As Control = tab.Controls(0)
            ctrl.BackColor = SystemColors.Window
            ctrl.Dock = DockStyle.Fill
            Return ctrl
        ElseIf tab.Controls.Count = 0 Then
            ' An empty page still gets a blank panel, so every button has a body.
            Return New panel_settings
        Else
            'create an temp control (to avoid an ugly movement)
            Dim temp_panel As New panel_settings
            ' ToArray takes a snapshot because adding a control to the new panel removes it from
            ' tab.Controls during the loop.
            For Each ctrl In tab.Controls.Cast(Of Control)().ToArray()
                temp_panel.Controls.Add(ctrl)
            Next
            temp_panel.BackColor = SystemColors.Window
            temp_panel.Dock = DockStyle.Fill
            Return temp_panel
        End If
    End Function

    Friend Sub select_tab(ByVal tab_body As Control)
        ' The static local keeps the last shown panel between calls, so selecting the same panel
        ' again does nothing.
        Static current_tab As Control = Nothing

        If Not current_tab Is tab_body Then
            'set bounds of control
            If Not current_tab Is Nothing Then
                ' The new panel takes the previous panel's bounds, so switching tabs keeps the
                ' same position and size.
                tab_body.Bounds = current_tab.Bounds
            End If

            current_tab = tab_body

            ' Layout is suspended while visibility changes, then resumed after focus and z-order
            ' are set.
            Me.Parent.SuspendLayout()

            'set needed control visible
            tab_body.Visible = True

            'set all other invisible
            For Each control As Control In Me.tab_enumerator
                If Not control Is tab_body Then
                    control.Visible = False
                End If
            Next

            tab_body.Focus()
            tab_body.BringToFront()
            Me.Parent.ResumeLayout()
        End If
    End Sub

    ''' <summary>
    ''' Panels come back in button order; buttons without a Control in Tag are skipped.
    ''' </summary>
    Friend Function tab_enumerator() As IEnumerable(Of Control)
        Dim result As New List(Of Control)

        For Each button As button In Me.tab_button_list
            If Not button.Tag Is Nothing AndAlso TypeOf button.Tag Is Control Then
                result.Add(button.Tag)
            End If
        Next

        Return result
    End Function

    Private Sub tab_selector_converter_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
End Class
End Namespace
