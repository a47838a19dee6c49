<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class _settings
    Inherits core.extensions.form_dpi_aware_per_monitor

    'Форма переопределяет dispose для очистки списка компонентов.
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

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(_settings))
        Me.close = New core.controls.button()
        Me.plugins_page = New System.Windows.Forms.TabPage()
        Me._plugins1 = New viewer_controls._plugins()
        Me.assoc_page = New System.Windows.Forms.TabPage()
        Me._file_assoc1 = New viewer_controls._file_assoc()
        Me.core_page = New System.Windows.Forms.TabPage()
        Me._core1 = New viewer_controls._core()
        Me.main_tab = New System.Windows.Forms.TabControl()
        Me.slide_show_page = New System.Windows.Forms.TabPage()
        Me.slide_show_panel = New core.controls.panel_settings()
        Me.slide_show_label = New core.controls.label()
        Me.slide_show_timeout_label = New core.controls.label()
        Me.slide_show_timeout = New System.Windows.Forms.TrackBar()
        Me.slide_show_loop = New core.controls.button.check_box()
        Me.slide_show_random = New core.controls.button.check_box()
        Me.Panel_toolbar1 = New core.controls.panel_toolbar()
        Me.Tab_selector_converter1 = New core.controls.tab_selector_converter()
        Me.plugins_page.SuspendLayout()
        Me.assoc_page.SuspendLayout()
        Me.core_page.SuspendLayout()
        Me.main_tab.SuspendLayout()
        Me.slide_show_page.SuspendLayout()
        Me.slide_show_panel.SuspendLayout()
        CType(Me.slide_show_timeout, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel_toolbar1.SuspendLayout()
        Me.SuspendLayout()
        '
        'close
        '
        Me.close.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.close.AutoSize = True
        Me.close.BackColor = System.Drawing.SystemColors.ControlLight
        Me.close.content_padding = New System.Windows.Forms.Padding(15, 10, 15, 10)
        Me.close.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Panel_toolbar1.Setflow_right_align(Me.close, True)
        Me.close.image_color_overlay = False
        Me.close.Location = New System.Drawing.Point(739, 6)
        Me.close.Margin = New System.Windows.Forms.Padding(3, 6, 3, 3)
        Me.close.Name = "close"
        Me.close.puff = 2
        Me.close.Size = New System.Drawing.Size(67, 37)
        Me.close.TabIndex = 0
        Me.close.Text = "Close"
        '
        'plugins_page
        '
        Me.plugins_page.Controls.Add(Me._plugins1)
        Me.plugins_page.Location = New System.Drawing.Point(4, 22)
        Me.plugins_page.Name = "plugins_page"
        Me.plugins_page.Size = New System.Drawing.Size(801, 481)
        Me.plugins_page.TabIndex = 4
        Me.plugins_page.Text = "Plugins"
        Me.plugins_page.UseVisualStyleBackColor = True
        '
        '_plugins1
        '
        Me._plugins1.BackColor = System.Drawing.SystemColors.Window
        Me._plugins1.Dock = System.Windows.Forms.DockStyle.Fill
        Me._plugins1.Location = New System.Drawing.Point(0, 0)
        Me._plugins1.Name = "_plugins1"
        Me._plugins1.Padding = New System.Windows.Forms.Padding(15, 5, 15, 15)
        Me._plugins1.Size = New System.Drawing.Size(801, 481)
        Me._plugins1.TabIndex = 0
        '
        'assoc_page
        '
        Me.assoc_page.BackColor = System.Drawing.Color.White
        Me.assoc_page.Controls.Add(Me._file_assoc1)
        Me.assoc_page.ForeColor = System.Drawing.Color.Black
        Me.assoc_page.Location = New System.Drawing.Point(4, 22)
        Me.assoc_page.Name = "assoc_page"
        Me.assoc_page.Padding = New System.Windows.Forms.Padding(15, 0, 15, 15)
        Me.assoc_page.Size = New System.Drawing.Size(801, 481)
        Me.assoc_page.TabIndex = 2
        Me.assoc_page.Text = "File associations"
        '
        '_file_assoc1
        '
        Me._file_assoc1.BackColor = System.Drawing.SystemColors.Window
        Me._file_assoc1.Dock = System.Windows.Forms.DockStyle.Fill
        Me._file_assoc1.Location = New System.Drawing.Point(15, 0)
        Me._file_assoc1.Name = "_file_assoc1"
        Me._file_assoc1.Size = New System.Drawing.Size(771, 466)
        Me._file_assoc1.TabIndex = 0
        '
        'core_page
        '
        Me.core_page.AutoScroll = True
        Me.core_page.Controls.Add(Me._core1)
        Me.core_page.Location = New System.Drawing.Point(4, 22)
        Me.core_page.Name = "core_page"
        Me.core_page.Padding = New System.Windows.Forms.Padding(10, 4, 10, 10)
        Me.core_page.Size = New System.Drawing.Size(801, 481)
        Me.core_page.TabIndex = 3
        Me.core_page.Text = "Browse"
        Me.core_page.UseVisualStyleBackColor = True
        '
        '_core1
        '
        Me._core1.BackColor = System.Drawing.SystemColors.Window
        Me._core1.Dock = System.Windows.Forms.DockStyle.Fill
        Me._core1.Location = New System.Drawing.Point(10, 4)
        Me._core1.Name = "_core1"
        Me._core1.Size = New System.Drawing.Size(781, 467)
        Me._core1.TabIndex = 0
        '
        'main_tab
        '
        Me.main_tab.Controls.Add(Me.core_page)
        Me.main_tab.Controls.Add(Me.assoc_page)
        Me.main_tab.Controls.Add(Me.plugins_page)
        Me.main_tab.Controls.Add(Me.slide_show_page)
        Me.main_tab.Dock = System.Windows.Forms.DockStyle.Fill
        Me.main_tab.Location = New System.Drawing.Point(7, 7)
        Me.main_tab.Name = "main_tab"
        Me.main_tab.SelectedIndex = 0
        Me.main_tab.Size = New System.Drawing.Size(809, 507)
        Me.main_tab.TabIndex = 0
        '
        'slide_show_page
        '
        Me.slide_show_page.BackColor = System.Drawing.Color.White
        Me.slide_show_page.Controls.Add(Me.slide_show_panel)
        Me.slide_show_page.ForeColor = System.Drawing.Color.Black
        Me.slide_show_page.Location = New System.Drawing.Point(4, 22)
        Me.slide_show_page.Name = "slide_show_page"
        Me.slide_show_page.Padding = New System.Windows.Forms.Padding(10, 4, 10, 10)
        Me.slide_show_page.Size = New System.Drawing.Size(801, 481)
        Me.slide_show_page.TabIndex = 5
        Me.slide_show_page.Text = "Slide show"
        '
        'slide_show_panel
        '
        Me.slide_show_panel.Controls.Add(Me.slide_show_label)
        Me.slide_show_panel.Controls.Add(Me.slide_show_timeout_label)
        Me.slide_show_panel.Controls.Add(Me.slide_show_timeout)
        Me.slide_show_panel.Controls.Add(Me.slide_show_loop)
        Me.slide_show_panel.Controls.Add(Me.slide_show_random)
        Me.slide_show_panel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.slide_show_panel.Location = New System.Drawing.Point(10, 4)
        Me.slide_show_panel.Name = "slide_show_panel"
        Me.slide_show_panel.Size = New System.Drawing.Size(781, 467)
        Me.slide_show_panel.TabIndex = 1
        '
        'slide_show_label
        '
        Me.slide_show_label.AutoSize = True
        Me.slide_show_label.Location = New System.Drawing.Point(3, 0)
        Me.slide_show_label.Name = "slide_show_label"
        Me.slide_show_label.Padding = New System.Windows.Forms.Padding(4)
        Me.slide_show_label.Size = New System.Drawing.Size(775, 21)
        Me.slide_show_label.TabIndex = 2
        Me.slide_show_label.Text = "Interval"
        Me.slide_show_label.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.slide_show_label.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        '
        'slide_show_timeout_label
        '
        Me.slide_show_timeout_label.AutoSize = True
        Me.slide_show_timeout_label.Location = New System.Drawing.Point(3, 21)
        Me.slide_show_timeout_label.Name = "slide_show_timeout_label"
        Me.slide_show_timeout_label.Padding = New System.Windows.Forms.Padding(4)
        Me.slide_show_timeout_label.Size = New System.Drawing.Size(775, 21)
        Me.slide_show_timeout_label.TabIndex = 1
        Me.slide_show_timeout_label.Text = "slide_show_interval_label"
        Me.slide_show_timeout_label.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.slide_show_timeout_label.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        '
        'slide_show_timeout
        '
        Me.slide_show_timeout.Location = New System.Drawing.Point(3, 45)
        Me.slide_show_timeout.Maximum = 30
        Me.slide_show_timeout.Minimum = 3
        Me.slide_show_timeout.Name = "slide_show_timeout"
        Me.slide_show_timeout.Size = New System.Drawing.Size(775, 45)
        Me.slide_show_timeout.TabIndex = 0
        Me.slide_show_timeout.TickStyle = System.Windows.Forms.TickStyle.Both
        Me.slide_show_timeout.Value = 3
        '
        'slide_show_loop
        '
        Me.slide_show_loop.auto_click_check = True
        Me.slide_show_loop.AutoSize = True
        Me.slide_show_loop.can_be_checked = True
        Me.slide_show_loop.check_style = core.controls.button.check_text.check_visible_style.check_box
        Me.slide_show_loop.color_scale = 0!
        Me.slide_show_loop.content_align = System.Drawing.ContentAlignment.MiddleLeft
        Me.slide_show_loop.content_padding = New System.Windows.Forms.Padding(8)
        Me.slide_show_loop.image_color_overlay = True
        Me.slide_show_loop.Location = New System.Drawing.Point(0, 98)
        Me.slide_show_loop.Margin = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.slide_show_loop.Name = "slide_show_loop"
        Me.slide_show_loop.puff = 0
        Me.slide_show_loop.Size = New System.Drawing.Size(781, 32)
        Me.slide_show_loop.TabIndex = 7
        Me.slide_show_loop.Text = "Loop current list"
        '
        'slide_show_random
        '
        Me.slide_show_random.auto_click_check = True
        Me.slide_show_random.AutoSize = True
        Me.slide_show_random.can_be_checked = True
        Me.slide_show_random.check_style = core.controls.button.check_text.check_visible_style.check_box
        Me.slide_show_random.color_scale = 0!
        Me.slide_show_random.content_align = System.Drawing.ContentAlignment.MiddleLeft
        Me.slide_show_random.content_padding = New System.Windows.Forms.Padding(8)
        Me.slide_show_random.Enabled = False
        Me.slide_show_random.image_color_overlay = True
        Me.slide_show_random.Location = New System.Drawing.Point(0, 135)
        Me.slide_show_random.Margin = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.slide_show_random.Name = "slide_show_random"
        Me.slide_show_random.puff = 0
        Me.slide_show_random.Size = New System.Drawing.Size(781, 32)
        Me.slide_show_random.TabIndex = 6
        Me.slide_show_random.Text = "Random"
        '
        'Panel_toolbar1
        '
        Me.Panel_toolbar1.AutoSize = True
        Me.Panel_toolbar1.Controls.Add(Me.close)
        Me.Panel_toolbar1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel_toolbar1.Location = New System.Drawing.Point(7, 514)
        Me.Panel_toolbar1.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel_toolbar1.Name = "Panel_toolbar1"
        Me.Panel_toolbar1.Size = New System.Drawing.Size(809, 46)
        Me.Panel_toolbar1.TabIndex = 3
        '
        'Tab_selector_converter1
        '
        Me.Tab_selector_converter1.AutoSize = True
        Me.Tab_selector_converter1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Tab_selector_converter1.Dock = System.Windows.Forms.DockStyle.Left
        Me.Tab_selector_converter1.Location = New System.Drawing.Point(7, 7)
        Me.Tab_selector_converter1.Name = "Tab_selector_converter1"
        Me.Tab_selector_converter1.Size = New System.Drawing.Size(0, 553)
        Me.Tab_selector_converter1.TabIndex = 4
        '
        '_settings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(823, 567)
        Me.Controls.Add(Me.main_tab)
        Me.Controls.Add(Me.Panel_toolbar1)
        Me.Controls.Add(Me.Tab_selector_converter1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(500, 400)
        Me.Name = "_settings"
        Me.Padding = New System.Windows.Forms.Padding(7)
        Me.Text = "Settings"
        Me.plugins_page.ResumeLayout(False)
        Me.assoc_page.ResumeLayout(False)
        Me.core_page.ResumeLayout(False)
        Me.main_tab.ResumeLayout(False)
        Me.slide_show_page.ResumeLayout(False)
        Me.slide_show_panel.ResumeLayout(False)
        Me.slide_show_panel.PerformLayout()
        CType(Me.slide_show_timeout, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel_toolbar1.ResumeLayout(False)
        Me.Panel_toolbar1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents close As core.controls.button
    Friend WithEvents plugins_page As System.Windows.Forms.TabPage
    Friend WithEvents _plugins1 As viewer_controls._plugins
    Friend WithEvents assoc_page As System.Windows.Forms.TabPage
    Friend WithEvents core_page As System.Windows.Forms.TabPage
    Friend WithEvents _core1 As viewer_controls._core
    Friend WithEvents main_tab As System.Windows.Forms.TabControl
    Friend WithEvents slide_show_page As System.Windows.Forms.TabPage
    Friend WithEvents slide_show_timeout As System.Windows.Forms.TrackBar
    Friend WithEvents slide_show_timeout_label As core.controls.label
    Friend WithEvents Panel_toolbar1 As core.controls.panel_toolbar
    Friend WithEvents slide_show_panel As core.controls.panel_settings
    Friend WithEvents slide_show_label As core.controls.label
    Friend WithEvents slide_show_loop As core.controls.button.check_box
    Friend WithEvents slide_show_random As core.controls.button.check_box
    Friend WithEvents Tab_selector_converter1 As core.controls.tab_selector_converter
    Friend WithEvents _file_assoc1 As viewer_controls._file_assoc
End Class
