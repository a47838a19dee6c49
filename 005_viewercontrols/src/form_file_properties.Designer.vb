<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class form_file_properties
    Inherits core.extensions.form_dpi_aware_per_monitor

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        SyncLock all_instances
            all_instances.Remove(Me)
        End SyncLock

        Try
            refresh_all_forms_posite_buttons()
        Catch ex As Exception
        End Try

        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(form_file_properties))
        Me.file_info_panel = New System.Windows.Forms.Panel()
        Me.small_preview = New System.Windows.Forms.PictureBox()
        Me.show_thumbnail_action = New core.controls.button()
        Me.forms_positing = New core.controls.button()
        Me.check_option = New core.controls.button()
        Me.filter_cancel_action = New core.controls.button()
        Me.refresh_action = New core.controls.button()
        Me.toolbar_panel = New core.controls.panel_toolbar()
        Me.label_filter = New core.controls.label()
        Me.filter = New System.Windows.Forms.ComboBox()
        Me.file_info_panel.SuspendLayout()
        CType(Me.small_preview, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.toolbar_panel.SuspendLayout()
        Me.SuspendLayout()
        '
        'file_info_panel
        '
        Me.file_info_panel.Controls.Add(Me.small_preview)
        Me.file_info_panel.Dock = System.Windows.Forms.DockStyle.Top
        Me.file_info_panel.Location = New System.Drawing.Point(0, 0)
        Me.file_info_panel.Margin = New System.Windows.Forms.Padding(2)
        Me.file_info_panel.Name = "file_info_panel"
        Me.file_info_panel.Size = New System.Drawing.Size(357, 109)
        Me.file_info_panel.TabIndex = 10
        Me.file_info_panel.Visible = False
        '
        'small_preview
        '
        Me.small_preview.BackColor = System.Drawing.Color.Black
        Me.small_preview.Dock = System.Windows.Forms.DockStyle.Fill
        Me.small_preview.Location = New System.Drawing.Point(0, 0)
        Me.small_preview.Margin = New System.Windows.Forms.Padding(2)
        Me.small_preview.Name = "small_preview"
        Me.small_preview.Size = New System.Drawing.Size(357, 109)
        Me.small_preview.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.small_preview.TabIndex = 0
        Me.small_preview.TabStop = False
        '
        'show_thumbnail_action
        '
        Me.show_thumbnail_action.content_padding = New System.Windows.Forms.Padding(4)
        Me.toolbar_panel.Setflow_right_align(Me.show_thumbnail_action, True)
        Me.show_thumbnail_action.ForeColor = System.Drawing.Color.LightGray
        Me.show_thumbnail_action.image = Global.viewer_controls.My.Resources.Resources.preview_64
        Me.show_thumbnail_action.image_color_overlay = True
        Me.show_thumbnail_action.Location = New System.Drawing.Point(295, 2)
        Me.show_thumbnail_action.Margin = New System.Windows.Forms.Padding(0)
        Me.show_thumbnail_action.Name = "show_thumbnail_action"
        Me.show_thumbnail_action.puff = 2
        Me.show_thumbnail_action.Size = New System.Drawing.Size(30, 30)
        Me.show_thumbnail_action.TabIndex = 6
        Me.show_thumbnail_action.tool_tip_text = "Show/hide thumbnail"
        '
        'forms_positing
        '
        Me.toolbar_panel.Setflow_right_align(Me.forms_positing, True)
        Me.forms_positing.image = Global.viewer_controls.My.Resources.Resources.windows_magic
        Me.forms_positing.image_color_overlay = True
        Me.forms_positing.Location = New System.Drawing.Point(325, 2)
        Me.forms_positing.Margin = New System.Windows.Forms.Padding(0)
        Me.forms_positing.mouse_right_click = True
        Me.forms_positing.Name = "forms_positing"
        Me.forms_positing.puff = 2
        Me.forms_positing.Size = New System.Drawing.Size(30, 30)
        Me.forms_positing.TabIndex = 5
        Me.forms_positing.tool_tip_text = "Arrange all windows on this screen in order"
        '
        'check_option
        '
        Me.check_option.image = Global.viewer_controls.My.Resources.Resources.check_64
        Me.check_option.image_color_overlay = True
        Me.check_option.Location = New System.Drawing.Point(2, 2)
        Me.check_option.Margin = New System.Windows.Forms.Padding(0)
        Me.check_option.Name = "check_option"
        Me.check_option.puff = 2
        Me.check_option.Size = New System.Drawing.Size(30, 30)
        Me.check_option.TabIndex = 0
        '
        'filter_cancel_action
        '
        Me.filter_cancel_action.Enabled = False
        Me.filter_cancel_action.image = Global.viewer_controls.My.Resources.Resources.cancel_64
        Me.filter_cancel_action.image_color_overlay = True
        Me.filter_cancel_action.Location = New System.Drawing.Point(139, 2)
        Me.filter_cancel_action.Margin = New System.Windows.Forms.Padding(0)
        Me.filter_cancel_action.Name = "filter_cancel_action"
        Me.filter_cancel_action.puff = 2
        Me.filter_cancel_action.Size = New System.Drawing.Size(30, 30)
        Me.filter_cancel_action.TabIndex = 3
        Me.filter_cancel_action.tool_tip_text = "Reset filter"
        '
        'refresh_action
        '
        Me.refresh_action.image = Global.viewer_controls.My.Resources.Resources.refresh_64
        Me.refresh_action.image_color_overlay = True
        Me.refresh_action.Location = New System.Drawing.Point(169, 2)
        Me.refresh_action.Margin = New System.Windows.Forms.Padding(0)
        Me.refresh_action.Name = "refresh_action"
        Me.refresh_action.puff = 2
        Me.refresh_action.Size = New System.Drawing.Size(30, 30)
        Me.refresh_action.TabIndex = 4
        Me.refresh_action.tool_tip_text = "Reload metadata"
        '
        'toolbar_panel
        '
        Me.toolbar_panel.AutoSize = True
        Me.toolbar_panel.Controls.Add(Me.check_option)
        Me.toolbar_panel.Controls.Add(Me.label_filter)
        Me.toolbar_panel.Controls.Add(Me.filter)
        Me.toolbar_panel.Controls.Add(Me.filter_cancel_action)
        Me.toolbar_panel.Controls.Add(Me.refresh_action)
        Me.toolbar_panel.Controls.Add(Me.show_thumbnail_action)
        Me.toolbar_panel.Controls.Add(Me.forms_positing)
        Me.toolbar_panel.Dock = System.Windows.Forms.DockStyle.Top
        Me.toolbar_panel.Location = New System.Drawing.Point(0, 109)
        Me.toolbar_panel.Name = "toolbar_panel"
        Me.toolbar_panel.Padding = New System.Windows.Forms.Padding(2)
        Me.toolbar_panel.Size = New System.Drawing.Size(357, 34)
        Me.toolbar_panel.TabIndex = 14
        '
        'label_filter
        '
        Me.label_filter.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.label_filter.AutoSize = True
        Me.label_filter.Location = New System.Drawing.Point(38, 10)
        Me.label_filter.Margin = New System.Windows.Forms.Padding(6, 0, 5, 0)
        Me.label_filter.Name = "label_filter"
        Me.label_filter.Size = New System.Drawing.Size(26, 13)
        Me.label_filter.TabIndex = 2
        Me.label_filter.Text = "filter"
        Me.label_filter.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.label_filter.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        '
        'filter
        '
        Me.filter.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.filter.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.filter.FormattingEnabled = True
        Me.filter.Location = New System.Drawing.Point(69, 6)
        Me.filter.Margin = New System.Windows.Forms.Padding(0, 3, 3, 3)
        Me.filter.Name = "filter"
        Me.filter.Size = New System.Drawing.Size(67, 21)
        Me.filter.TabIndex = 2
        '
        'form_file_properties
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(35, Byte), Integer), CType(CType(35, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(357, 587)
        Me.Controls.Add(Me.toolbar_panel)
        Me.Controls.Add(Me.file_info_panel)
        Me.ForeColor = System.Drawing.Color.White
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(200, 200)
        Me.Name = "form_file_properties"
        Me.Text = "file_properties"
        Me.file_info_panel.ResumeLayout(False)
        CType(Me.small_preview, System.ComponentModel.ISupportInitialize).EndInit()
        Me.toolbar_panel.ResumeLayout(False)
        Me.toolbar_panel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents file_info_panel As System.Windows.Forms.Panel
    Friend WithEvents small_preview As System.Windows.Forms.PictureBox
    Friend WithEvents check_option As core.controls.button
    Friend WithEvents refresh_action As core.controls.button
    Friend WithEvents label_filter As core.controls.label
    Friend WithEvents filter As System.Windows.Forms.ComboBox
    Friend WithEvents filter_cancel_action As core.controls.button
    Friend WithEvents forms_positing As core.controls.button
    Friend WithEvents toolbar_panel As core.controls.panel_toolbar
    Friend WithEvents show_thumbnail_action As core.controls.button
End Class
