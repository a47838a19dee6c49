<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class _file_assoc
    Inherits System.Windows.Forms.UserControl

    'UserControl reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(_file_assoc))
        Me.assoc_list_view = New viewer_controls.list_view_checks()
        Me.assoc_bottom_toolbar = New core.controls.panel_toolbar()
        Me.assoc_selector_base = New core.controls.button()
        Me.assoc_all = New core.controls.button()
        Me.assoc_delete_all = New core.controls.button()
        Me.apply_assoc = New core.controls.button.menu_text()
        Me.assoc_sub_panel = New core.controls.panel_toolbar()
        Me.label_filter = New core.controls.label()
        Me.filter = New System.Windows.Forms.TextBox()
        Me.filter_cancel_action = New core.controls.button()
        Me.assoc_refresh = New core.controls.button()
        Me.assoc_bottom_toolbar.SuspendLayout
        Me.assoc_sub_panel.SuspendLayout
        Me.SuspendLayout
        '
        'assoc_list_view
        '
        Me.assoc_list_view.alter_colors = false
        Me.assoc_list_view.BackColor = System.Drawing.Color.FromArgb(CType(CType(255,Byte),Integer), CType(CType(255,Byte),Integer), CType(CType(255,Byte),Integer))
        Me.assoc_list_view.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.assoc_list_view.disable_name_localization = true
        Me.assoc_list_view.Dock = System.Windows.Forms.DockStyle.Fill
        Me.assoc_list_view.filter = "*"
        Me.assoc_list_view.items = Nothing
        Me.assoc_list_view.Location = New System.Drawing.Point(0, 36)
        Me.assoc_list_view.Name = "assoc_list_view"
        Me.assoc_list_view.selected = Nothing
        Me.assoc_list_view.selected_index = 0
        Me.assoc_list_view.selection = New viewer_controls.list_view_checks.item(-1) {}
        Me.assoc_list_view.Size = New System.Drawing.Size(556, 242)
        Me.assoc_list_view.TabIndex = 2
        '
        'assoc_bottom_toolbar
        '
        Me.assoc_bottom_toolbar.AutoSize = true
        Me.assoc_bottom_toolbar.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.assoc_bottom_toolbar.Controls.Add(Me.assoc_selector_base)
        Me.assoc_bottom_toolbar.Controls.Add(Me.assoc_all)
        Me.assoc_bottom_toolbar.Controls.Add(Me.assoc_delete_all)
        Me.assoc_bottom_toolbar.Controls.Add(Me.apply_assoc)
        Me.assoc_bottom_toolbar.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.assoc_bottom_toolbar.Location = New System.Drawing.Point(0, 278)
        Me.assoc_bottom_toolbar.Name = "assoc_bottom_toolbar"
        Me.assoc_bottom_toolbar.Size = New System.Drawing.Size(556, 83)
        Me.assoc_bottom_toolbar.TabIndex = 4
        '
        'assoc_selector_base
        '
        Me.assoc_selector_base.AutoSize = true
        Me.assoc_selector_base.BackColor = System.Drawing.SystemColors.Control
        Me.assoc_selector_base.content_padding = New System.Windows.Forms.Padding(8)
        Me.assoc_selector_base.image_color_overlay = false
        Me.assoc_selector_base.Location = New System.Drawing.Point(0, 3)
        Me.assoc_selector_base.Margin = New System.Windows.Forms.Padding(0, 3, 10, 3)
        Me.assoc_selector_base.Name = "assoc_selector_base"
        Me.assoc_selector_base.puff = 2
        Me.assoc_selector_base.Size = New System.Drawing.Size(86, 33)
        Me.assoc_selector_base.TabIndex = 3
        Me.assoc_selector_base.Text = "base_button"
        '
        'assoc_all
        '
        Me.assoc_all.AutoSize = true
        Me.assoc_all.BackColor = System.Drawing.SystemColors.Control
        Me.assoc_all.content_padding = New System.Windows.Forms.Padding(8)
        Me.assoc_all.image_color_overlay = false
        Me.assoc_all.Location = New System.Drawing.Point(96, 3)
        Me.assoc_all.Margin = New System.Windows.Forms.Padding(0, 3, 10, 3)
        Me.assoc_all.Name = "assoc_all"
        Me.assoc_all.puff = 2
        Me.assoc_all.Size = New System.Drawing.Size(68, 33)
        Me.assoc_all.TabIndex = 50
        Me.assoc_all.Text = "select all"
        '
        'assoc_delete_all
        '
        Me.assoc_delete_all.AutoSize = true
        Me.assoc_delete_all.BackColor = System.Drawing.SystemColors.Control
        Me.assoc_delete_all.content_padding = New System.Windows.Forms.Padding(8)
        Me.assoc_delete_all.image_color_overlay = true
        Me.assoc_delete_all.Location = New System.Drawing.Point(174, 3)
        Me.assoc_delete_all.Margin = New System.Windows.Forms.Padding(0, 3, 10, 3)
        Me.assoc_delete_all.Name = "assoc_delete_all"
        Me.assoc_delete_all.puff = 2
        Me.assoc_delete_all.Size = New System.Drawing.Size(49, 33)
        Me.assoc_delete_all.TabIndex = 60
        Me.assoc_delete_all.Text = "clear"
        '
        'apply_assoc
        '
        Me.apply_assoc.auto_click_check = false
        Me.apply_assoc.AutoSize = true
        Me.apply_assoc.BackColor = System.Drawing.SystemColors.Control
        Me.apply_assoc.can_be_checked = true
        Me.apply_assoc.content_align = System.Drawing.ContentAlignment.MiddleLeft
        Me.apply_assoc.content_padding = New System.Windows.Forms.Padding(8)
        Me.apply_assoc.dock = System.Windows.Forms.DockStyle.None
        Me.assoc_bottom_toolbar.Setflow_new_line(Me.apply_assoc, true)
        Me.apply_assoc.image_box_size = 16
        Me.apply_assoc.image_color_overlay = true
        Me.apply_assoc.Location = New System.Drawing.Point(0, 44)
        Me.apply_assoc.Margin = New System.Windows.Forms.Padding(0, 5, 3, 3)
        Me.apply_assoc.Name = "apply_assoc"
        Me.apply_assoc.puff = 2
        Me.apply_assoc.Size = New System.Drawing.Size(72, 36)
        Me.apply_assoc.sub_menu = Nothing
        Me.apply_assoc.TabIndex = 70
        Me.apply_assoc.Text = "Apply"
        '
        'assoc_sub_panel
        '
        Me.assoc_sub_panel.AutoSize = true
        Me.assoc_sub_panel.Controls.Add(Me.label_filter)
        Me.assoc_sub_panel.Controls.Add(Me.filter)
        Me.assoc_sub_panel.Controls.Add(Me.filter_cancel_action)
        Me.assoc_sub_panel.Controls.Add(Me.assoc_refresh)
        Me.assoc_sub_panel.Dock = System.Windows.Forms.DockStyle.Top
        Me.assoc_sub_panel.Location = New System.Drawing.Point(0, 0)
        Me.assoc_sub_panel.Margin = New System.Windows.Forms.Padding(0)
        Me.assoc_sub_panel.Name = "assoc_sub_panel"
        Me.assoc_sub_panel.Size = New System.Drawing.Size(556, 36)
        Me.assoc_sub_panel.TabIndex = 3
        '
        'label_filter
        '
        Me.label_filter.AutoSize = true
        Me.label_filter.Location = New System.Drawing.Point(0, 11)
        Me.label_filter.Margin = New System.Windows.Forms.Padding(0, 0, 6, 0)
        Me.label_filter.Name = "label_filter"
        Me.label_filter.Size = New System.Drawing.Size(26, 13)
        Me.label_filter.TabIndex = 4
        Me.label_filter.Text = "filter"
        Me.label_filter.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.label_filter.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        '
        'filter
        '
        Me.filter.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.filter.Location = New System.Drawing.Point(32, 8)
        Me.filter.Margin = New System.Windows.Forms.Padding(0, 3, 3, 3)
        Me.filter.MinimumSize = New System.Drawing.Size(60, 4)
        Me.filter.Name = "filter"
        Me.filter.Size = New System.Drawing.Size(60, 20)
        Me.filter.TabIndex = 5
        '
        'filter_cancel_action
        '
        Me.filter_cancel_action.content_padding = New System.Windows.Forms.Padding(4)
        Me.filter_cancel_action.Enabled = false
        Me.filter_cancel_action.ForeColor = System.Drawing.SystemColors.GrayText
        Me.filter_cancel_action.image = CType(resources.GetObject("filter_cancel_action.image"),System.Drawing.Image)
        Me.filter_cancel_action.image_color_overlay = true
        Me.filter_cancel_action.Location = New System.Drawing.Point(98, 3)
        Me.filter_cancel_action.Name = "filter_cancel_action"
        Me.filter_cancel_action.puff = 2
        Me.filter_cancel_action.Size = New System.Drawing.Size(30, 30)
        Me.filter_cancel_action.TabIndex = 6
        Me.filter_cancel_action.tool_tip_text = "Reset filter"
        '
        'assoc_refresh
        '
        Me.assoc_refresh.content_padding = New System.Windows.Forms.Padding(4)
        Me.assoc_sub_panel.Setflow_right_align(Me.assoc_refresh, true)
        Me.assoc_refresh.ForeColor = System.Drawing.SystemColors.GrayText
        Me.assoc_refresh.image = CType(resources.GetObject("assoc_refresh.image"),System.Drawing.Image)
        Me.assoc_refresh.image_color_overlay = true
        Me.assoc_refresh.Location = New System.Drawing.Point(523, 3)
        Me.assoc_refresh.Name = "assoc_refresh"
        Me.assoc_refresh.puff = 2
        Me.assoc_refresh.Size = New System.Drawing.Size(30, 30)
        Me.assoc_refresh.TabIndex = 7
        Me.assoc_refresh.tool_tip_text = "Update file associations"
        '
        '_file_assoc
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.Controls.Add(Me.assoc_list_view)
        Me.Controls.Add(Me.assoc_bottom_toolbar)
        Me.Controls.Add(Me.assoc_sub_panel)
        Me.Name = "_file_assoc"
        Me.Size = New System.Drawing.Size(556, 361)
        Me.assoc_bottom_toolbar.ResumeLayout(false)
        Me.assoc_bottom_toolbar.PerformLayout
        Me.assoc_sub_panel.ResumeLayout(false)
        Me.assoc_sub_panel.PerformLayout
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents assoc_list_view As viewer_controls.list_view_checks
    Friend WithEvents assoc_sub_panel As core.controls.panel_toolbar
    Friend WithEvents label_filter As core.controls.label
    Friend WithEvents filter As System.Windows.Forms.TextBox
    Friend WithEvents filter_cancel_action As core.controls.button
    Friend WithEvents assoc_refresh As core.controls.button
    Friend WithEvents apply_assoc As core.controls.button.menu_text
    Friend WithEvents assoc_delete_all As core.controls.button
    Friend WithEvents assoc_all As core.controls.button
    Friend WithEvents assoc_selector_base As core.controls.button
    Friend WithEvents assoc_bottom_toolbar As core.controls.panel_toolbar
End Class
