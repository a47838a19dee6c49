Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class _core
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me._core_panel_settings = New core.controls.panel_settings()
        Me.label_show = New core.controls.label
        Me.show_assoced = New core.controls.button.radio_button()
        Me.show_support = New core.controls.button.radio_button()
        Me.show_all = New core.controls.button.radio_button()
        Me.label_sort_by = New core.controls.label
        Me.sort_by = New System.Windows.Forms.FlowLayoutPanel()
        Me.sort_by_name = New core.controls.button.radio_button()
        Me.sort_by_date = New core.controls.button.radio_button()
        Me.sort_by_size = New core.controls.button.radio_button()
        Me.sort_by_type_name = New core.controls.button.radio_button()
        Me.label_sort_direction = New core.controls.label
        Me.sort_direction = New System.Windows.Forms.FlowLayoutPanel()
        Me.sort_asc = New core.controls.button.radio_button()
        Me.sort_desc = New core.controls.button.radio_button()
        Me.enable_grouping = New core.controls.button.check_box()
        Me.use_custom_recycle_bin = New core.controls.button.check_box()
        Me.recycle_bin_path = New viewer_controls.path_selector()
        Me.save_thumbs_to_cache = New core.controls.button.check_box()
        Me._core_panel_settings.SuspendLayout()
        Me.sort_by.SuspendLayout()
        Me.sort_direction.SuspendLayout()
        Me.SuspendLayout()
        '
        '_core_panel_settings
        '
        Me._core_panel_settings.Controls.Add(Me.label_show)
        Me._core_panel_settings.Controls.Add(Me.show_assoced)
        Me._core_panel_settings.Controls.Add(Me.show_support)
        Me._core_panel_settings.Controls.Add(Me.show_all)
        Me._core_panel_settings.Controls.Add(Me.label_sort_by)
        Me._core_panel_settings.Controls.Add(Me.sort_by)
        Me._core_panel_settings.Controls.Add(Me.label_sort_direction)
        Me._core_panel_settings.Controls.Add(Me.sort_direction)
        Me._core_panel_settings.Controls.Add(Me.enable_grouping)
        Me._core_panel_settings.Controls.Add(Me.use_custom_recycle_bin)
        Me._core_panel_settings.Controls.Add(Me.recycle_bin_path)
        Me._core_panel_settings.Controls.Add(Me.save_thumbs_to_cache)
        Me._core_panel_settings.Dock = System.Windows.Forms.DockStyle.Fill
        Me._core_panel_settings.Location = New System.Drawing.Point(0, 0)
        Me._core_panel_settings.Name = "_core_panel_settings"
        Me._core_panel_settings.Size = New System.Drawing.Size(760, 670)
        Me._core_panel_settings.TabIndex = 3
        '
        'label_show
        '
        Me.label_show.AutoSize = True
        Me.label_show.Location = New System.Drawing.Point(0, 0)
        Me.label_show.Margin = New System.Windows.Forms.Padding(0)
        Me.label_show.Name = "label_show"
        Me.label_show.Padding = New System.Windows.Forms.Padding(4, 4, 4, 0)
        Me.label_show.Size = New System.Drawing.Size(760, 17)
        Me.label_show.TabIndex = 4
        Me.label_show.Text = "Open"
        Me.label_show.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.label_show.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        '
        'show_assoced
        '
        Me.show_assoced.auto_click_check = True
        Me.show_assoced.AutoSize = True
        Me.show_assoced.can_be_checked = True
        Me.show_assoced.check_style = core.controls.button.check_text.check_visible_style.show_circle_mark
        Me.show_assoced.color_scale = 0.0!
        Me.show_assoced.content_align = System.Drawing.ContentAlignment.MiddleLeft
        Me.show_assoced.content_padding = New System.Windows.Forms.Padding(8)
        Me.show_assoced.image_color_overlay = True
        Me.show_assoced.Location = New System.Drawing.Point(15, 17)
        Me.show_assoced.Margin = New System.Windows.Forms.Padding(15, 0, 2, 2)
        Me.show_assoced.Name = "show_assoced"
        Me.show_assoced.puff = 0
        Me.show_assoced.Size = New System.Drawing.Size(743, 32)
        Me.show_assoced.TabIndex = 0
        Me.show_assoced.Text = "only application-associated formats"
        '
        'show_support
        '
        Me.show_support.auto_click_check = True
        Me.show_support.AutoSize = True
        Me.show_support.can_be_checked = True
        Me.show_support.check_style = core.controls.button.check_text.check_visible_style.show_circle_mark
        Me.show_support.checked = True
        Me.show_support.color_scale = 0.0!
        Me.show_support.content_align = System.Drawing.ContentAlignment.MiddleLeft
        Me.show_support.content_padding = New System.Windows.Forms.Padding(8)
        Me.show_support.image_color_overlay = True
        Me.show_support.Location = New System.Drawing.Point(15, 53)
        Me.show_support.Margin = New System.Windows.Forms.Padding(15, 2, 2, 2)
        Me.show_support.Name = "show_support"
        Me.show_support.puff = 0
        Me.show_support.Size = New System.Drawing.Size(743, 32)
        Me.show_support.TabIndex = 1
        Me.show_support.Text = "all supported formats"
        '
        'show_all
        '
        Me.show_all.auto_click_check = True
        Me.show_all.AutoSize = True
        Me.show_all.can_be_checked = True
        Me.show_all.check_style = core.controls.button.check_text.check_visible_style.show_circle_mark
        Me.show_all.color_scale = 0.0!
        Me.show_all.content_align = System.Drawing.ContentAlignment.MiddleLeft
        Me.show_all.content_padding = New System.Windows.Forms.Padding(8)
        Me.show_all.image_color_overlay = True
        Me.show_all.Location = New System.Drawing.Point(15, 89)
        Me.show_all.Margin = New System.Windows.Forms.Padding(15, 2, 2, 2)
        Me.show_all.Name = "show_all"
        Me.show_all.puff = 0
        Me.show_all.Size = New System.Drawing.Size(743, 32)
        Me.show_all.TabIndex = 2
        Me.show_all.Text = "try to open every file"
        '
        'label_sort_by
        '
        Me.label_sort_by.AutoSize = True
        Me.label_sort_by.Location = New System.Drawing.Point(0, 123)
        Me.label_sort_by.Margin = New System.Windows.Forms.Padding(0)
        Me.label_sort_by.Name = "label_sort_by"
        Me.label_sort_by.Padding = New System.Windows.Forms.Padding(4, 4, 4, 0)
        Me.label_sort_by.Size = New System.Drawing.Size(760, 17)
        Me.label_sort_by.TabIndex = 5
        Me.label_sort_by.Text = "Sort by"
        Me.label_sort_by.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.label_sort_by.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        '
        'sort_by
        '
        Me.sort_by.AutoSize = True
        Me.sort_by.Controls.Add(Me.sort_by_name)
        Me.sort_by.Controls.Add(Me.sort_by_date)
        Me.sort_by.Controls.Add(Me.sort_by_size)
        Me.sort_by.Controls.Add(Me.sort_by_type_name)
        Me.sort_by.Location = New System.Drawing.Point(3, 140)
        Me.sort_by.Margin = New System.Windows.Forms.Padding(3, 0, 3, 3)
        Me.sort_by.Name = "sort_by"
        Me.sort_by.Padding = New System.Windows.Forms.Padding(15, 0, 0, 0)
        Me.sort_by.Size = New System.Drawing.Size(754, 34)
        Me.sort_by.TabIndex = 3
        '
        'sort_by_name
        '
        Me.sort_by_name.auto_click_check = True
        Me.sort_by_name.AutoSize = True
        Me.sort_by_name.can_be_checked = True
        Me.sort_by_name.check_style = core.controls.button.check_text.check_visible_style.show_circle_mark
        Me.sort_by_name.checked = True
        Me.sort_by_name.color_scale = 0.0!
        Me.sort_by_name.content_align = System.Drawing.ContentAlignment.MiddleLeft
        Me.sort_by_name.content_padding = New System.Windows.Forms.Padding(8)
        Me.sort_by_name.image_color_overlay = True
        Me.sort_by_name.Location = New System.Drawing.Point(17, 0)
        Me.sort_by_name.Margin = New System.Windows.Forms.Padding(2, 0, 2, 2)
        Me.sort_by_name.Name = "sort_by_name"
        Me.sort_by_name.puff = 0
        Me.sort_by_name.Size = New System.Drawing.Size(68, 32)
        Me.sort_by_name.TabIndex = 3
        Me.sort_by_name.Text = "name"
        '
        'sort_by_date
        '
        Me.sort_by_date.auto_click_check = True
        Me.sort_by_date.AutoSize = True
        Me.sort_by_date.can_be_checked = True
        Me.sort_by_date.check_style = core.controls.button.check_text.check_visible_style.show_circle_mark
        Me.sort_by_date.color_scale = 0.0!
        Me.sort_by_date.content_align = System.Drawing.ContentAlignment.MiddleLeft
        Me.sort_by_date.content_padding = New System.Windows.Forms.Padding(8)
        Me.sort_by_date.image_color_overlay = True
        Me.sort_by_date.Location = New System.Drawing.Point(89, 0)
        Me.sort_by_date.Margin = New System.Windows.Forms.Padding(2, 0, 2, 2)
        Me.sort_by_date.Name = "sort_by_date"
        Me.sort_by_date.puff = 0
        Me.sort_by_date.Size = New System.Drawing.Size(61, 32)
        Me.sort_by_date.TabIndex = 4
        Me.sort_by_date.Text = "date"
        '
        'sort_by_size
        '
        Me.sort_by_size.auto_click_check = True
        Me.sort_by_size.AutoSize = True
        Me.sort_by_size.can_be_checked = True
        Me.sort_by_size.check_style = core.controls.button.check_text.check_visible_style.show_circle_mark
        Me.sort_by_size.color_scale = 0.0!
        Me.sort_by_size.content_align = System.Drawing.ContentAlignment.MiddleLeft
        Me.sort_by_size.content_padding = New System.Windows.Forms.Padding(8)
        Me.sort_by_size.image_color_overlay = True
        Me.sort_by_size.Location = New System.Drawing.Point(154, 0)
        Me.sort_by_size.Margin = New System.Windows.Forms.Padding(2, 0, 2, 2)
        Me.sort_by_size.Name = "sort_by_size"
        Me.sort_by_size.puff = 0
        Me.sort_by_size.Size = New System.Drawing.Size(59, 32)
        Me.sort_by_size.TabIndex = 5
        Me.sort_by_size.Text = "size"
        '
        'sort_by_type_name
        '
        Me.sort_by_type_name.auto_click_check = True
        Me.sort_by_type_name.AutoSize = True
        Me.sort_by_type_name.can_be_checked = True
        Me.sort_by_type_name.check_style = core.controls.button.check_text.check_visible_style.show_circle_mark
        Me.sort_by_type_name.color_scale = 0.0!
        Me.sort_by_type_name.content_align = System.Drawing.ContentAlignment.MiddleLeft
        Me.sort_by_type_name.content_padding = New System.Windows.Forms.Padding(8)
        Me.sort_by_type_name.image_color_overlay = True
        Me.sort_by_type_name.Location = New System.Drawing.Point(217, 0)
        Me.sort_by_type_name.Margin = New System.Windows.Forms.Padding(2, 0, 2, 2)
        Me.sort_by_type_name.Name = "sort_by_type_name"
        Me.sort_by_type_name.puff = 0
        Me.sort_by_type_name.Size = New System.Drawing.Size(61, 32)
        Me.sort_by_type_name.TabIndex = 6
        Me.sort_by_type_name.Text = "type"
        '
        'label_sort_direction
        '
        Me.label_sort_direction.AutoSize = True
        Me.label_sort_direction.Location = New System.Drawing.Point(0, 177)
        Me.label_sort_direction.Margin = New System.Windows.Forms.Padding(0)
        Me.label_sort_direction.Name = "label_sort_direction"
        Me.label_sort_direction.Padding = New System.Windows.Forms.Padding(4, 4, 4, 0)
        Me.label_sort_direction.Size = New System.Drawing.Size(760, 17)
        Me.label_sort_direction.TabIndex = 6
        Me.label_sort_direction.Text = "Sort direction"
        Me.label_sort_direction.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.label_sort_direction.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        '
        'sort_direction
        '
        Me.sort_direction.AutoSize = True
        Me.sort_direction.Controls.Add(Me.sort_asc)
        Me.sort_direction.Controls.Add(Me.sort_desc)
        Me.sort_direction.Location = New System.Drawing.Point(3, 194)
        Me.sort_direction.Margin = New System.Windows.Forms.Padding(3, 0, 3, 3)
        Me.sort_direction.Name = "sort_direction"
        Me.sort_direction.Padding = New System.Windows.Forms.Padding(15, 0, 0, 0)
        Me.sort_direction.Size = New System.Drawing.Size(754, 34)
        Me.sort_direction.TabIndex = 4
        '
        'sort_asc
        '
        Me.sort_asc.auto_click_check = True
        Me.sort_asc.AutoSize = True
        Me.sort_asc.can_be_checked = True
        Me.sort_asc.check_style = core.controls.button.check_text.check_visible_style.show_circle_mark
        Me.sort_asc.checked = True
        Me.sort_asc.color_scale = 0.0!
        Me.sort_asc.content_align = System.Drawing.ContentAlignment.MiddleLeft
        Me.sort_asc.content_padding = New System.Windows.Forms.Padding(8)
        Me.sort_asc.image_color_overlay = True
        Me.sort_asc.Location = New System.Drawing.Point(17, 0)
        Me.sort_asc.Margin = New System.Windows.Forms.Padding(2, 0, 2, 2)
        Me.sort_asc.Name = "sort_asc"
        Me.sort_asc.puff = 0
        Me.sort_asc.Size = New System.Drawing.Size(76, 32)
        Me.sort_asc.TabIndex = 0
        Me.sort_asc.Text = "ascend"
        '
        'sort_desc
        '
        Me.sort_desc.auto_click_check = True
        Me.sort_desc.AutoSize = True
        Me.sort_desc.can_be_checked = True
        Me.sort_desc.check_style = core.controls.button.check_text.check_visible_style.show_circle_mark
        Me.sort_desc.color_scale = 0.0!
        Me.sort_desc.content_align = System.Drawing.ContentAlignment.MiddleLeft
        Me.sort_desc.content_padding = New System.Windows.Forms.Padding(8)
        Me.sort_desc.image_color_overlay = True
        Me.sort_desc.Location = New System.Drawing.Point(97, 0)
        Me.sort_desc.Margin = New System.Windows.Forms.Padding(2, 0, 2, 2)
        Me.sort_desc.Name = "sort_desc"
        Me.sort_desc.puff = 0
        Me.sort_desc.Size = New System.Drawing.Size(82, 32)
        Me.sort_desc.TabIndex = 1
        Me.sort_desc.Text = "descend"
        '
        'enable_grouping
        '
        Me.enable_grouping.auto_click_check = True
        Me.enable_grouping.AutoSize = True
        Me.enable_grouping.can_be_checked = True
        Me.enable_grouping.check_style = core.controls.button.check_text.check_visible_style.show_checkmark
        Me.enable_grouping.color_scale = 0.0!
        Me.enable_grouping.content_align = System.Drawing.ContentAlignment.MiddleLeft
        Me.enable_grouping.content_padding = New System.Windows.Forms.Padding(8)
        Me.enable_grouping.image_color_overlay = True
        Me.enable_grouping.Location = New System.Drawing.Point(0, 236)
        Me.enable_grouping.Margin = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.enable_grouping.Name = "enable_grouping"
        Me.enable_grouping.puff = 0
        Me.enable_grouping.Size = New System.Drawing.Size(760, 32)
        Me.enable_grouping.TabIndex = 5
        Me.enable_grouping.Text = "use grouping"
        '
        'use_custom_recycle_bin
        '
        Me.use_custom_recycle_bin.auto_click_check = True
        Me.use_custom_recycle_bin.AutoSize = True
        Me.use_custom_recycle_bin.can_be_checked = True
        Me.use_custom_recycle_bin.check_style = core.controls.button.check_text.check_visible_style.show_checkmark
        Me.use_custom_recycle_bin.color_scale = 0.0!
        Me.use_custom_recycle_bin.content_align = System.Drawing.ContentAlignment.MiddleLeft
        Me.use_custom_recycle_bin.content_padding = New System.Windows.Forms.Padding(8)
        Me.use_custom_recycle_bin.image_color_overlay = True
        Me.use_custom_recycle_bin.Location = New System.Drawing.Point(0, 271)
        Me.use_custom_recycle_bin.Margin = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.use_custom_recycle_bin.Name = "use_custom_recycle_bin"
        Me.use_custom_recycle_bin.puff = 0
        Me.use_custom_recycle_bin.Size = New System.Drawing.Size(760, 32)
        Me.use_custom_recycle_bin.TabIndex = 6
        Me.use_custom_recycle_bin.Text = "enable custom recycle bin"
        '
        'recycle_bin_path
        '
        Me.recycle_bin_path.AutoSize = False
        Me.recycle_bin_path.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.recycle_bin_path.Location = New System.Drawing.Point(3, 306)
        Me.recycle_bin_path.Name = "recycle_bin_path"
        Me.recycle_bin_path.path = ""
        Me.recycle_bin_path.Size = New System.Drawing.Size(754, 34)
        Me.recycle_bin_path.TabIndex = 7
        '
        'save_thumbs_to_cache
        '
        Me.save_thumbs_to_cache.auto_click_check = True
        Me.save_thumbs_to_cache.AutoSize = True
        Me.save_thumbs_to_cache.can_be_checked = True
        Me.save_thumbs_to_cache.check_style = core.controls.button.check_text.check_visible_style.show_checkmark
        Me.save_thumbs_to_cache.color_scale = 0.0!
        Me.save_thumbs_to_cache.content_align = System.Drawing.ContentAlignment.MiddleLeft
        Me.save_thumbs_to_cache.content_padding = New System.Windows.Forms.Padding(8)
        Me.save_thumbs_to_cache.image_color_overlay = True
        Me.save_thumbs_to_cache.Location = New System.Drawing.Point(0, 348)
        Me.save_thumbs_to_cache.Margin = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.save_thumbs_to_cache.Name = "save_thumbs_to_cache"
        Me.save_thumbs_to_cache.puff = 0
        Me.save_thumbs_to_cache.Size = New System.Drawing.Size(760, 32)
        Me.save_thumbs_to_cache.TabIndex = 8
        Me.save_thumbs_to_cache.Text = "use thumbnail caching"
        Me.save_thumbs_to_cache.Visible = False
        '
        '_core
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.Controls.Add(Me._core_panel_settings)
        Me.Name = "_core"
        Me.Size = New System.Drawing.Size(760, 670)
        Me._core_panel_settings.ResumeLayout(False)
        Me._core_panel_settings.PerformLayout()
        Me.sort_by.ResumeLayout(False)
        Me.sort_by.PerformLayout()
        Me.sort_direction.ResumeLayout(False)
        Me.sort_direction.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents show_all As core.controls.button.radio_button
    Private WithEvents sort_by_type_name As core.controls.button.radio_button
    Private WithEvents sort_by_size As core.controls.button.radio_button
    Private WithEvents sort_by_date As core.controls.button.radio_button
    Private WithEvents sort_by_name As core.controls.button.radio_button
    Private WithEvents sort_desc As core.controls.button.radio_button
    Private WithEvents sort_asc As core.controls.button.radio_button
    Friend WithEvents sort_by As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents sort_direction As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents recycle_bin_path As viewer_controls.path_selector
    Friend WithEvents use_custom_recycle_bin As core.controls.button.check_box
    Friend WithEvents enable_grouping As core.controls.button.check_box
    Friend WithEvents label_show As core.controls.label
    Private WithEvents show_assoced As core.controls.button.radio_button
    Friend WithEvents _core_panel_settings As core.controls.panel_settings
    Friend WithEvents label_sort_by As core.controls.label
    Friend WithEvents label_sort_direction As core.controls.label
    Private WithEvents show_support As core.controls.button.radio_button
    Friend WithEvents save_thumbs_to_cache As core.controls.button.check_box

End Class
