<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class _error_report
    Inherits Core.extensions.form_dpi_aware_per_monitor

    'Form overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(_error_report))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label1 = New Core.controls.label()
        Me.title_label = New Core.controls.label()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.continue_btn = New Core.controls.button()
        Me.Panel_toolbar1 = New Core.controls.panel_toolbar()
        Me.send_report_btn = New Core.controls.button()
        Me.exit_btn = New Core.controls.button()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel_toolbar1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Left
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(10, 23)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(193, 210)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label1.Location = New System.Drawing.Point(203, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(109, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "An error has occurred"
        Me.Label1.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        '
        'title_label
        '
        Me.title_label.AutoSize = True
        Me.title_label.Dock = System.Windows.Forms.DockStyle.Top
        Me.title_label.Location = New System.Drawing.Point(10, 10)
        Me.title_label.Margin = New System.Windows.Forms.Padding(0, 10, 0, 15)
        Me.title_label.Name = "title_label"
        Me.title_label.Size = New System.Drawing.Size(78, 13)
        Me.title_label.TabIndex = 1
        Me.title_label.Text = "Application title"
        Me.title_label.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        '
        'TextBox1
        '
        Me.TextBox1.BackColor = System.Drawing.Color.Black
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(183, Byte), Integer), CType(CType(183, Byte), Integer))
        Me.TextBox1.Location = New System.Drawing.Point(203, 36)
        Me.TextBox1.MinimumSize = New System.Drawing.Size(0, 80)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox1.Size = New System.Drawing.Size(450, 197)
        Me.TextBox1.TabIndex = 2
        '
        'continue_btn
        '
        Me.continue_btn.AutoSize = True
        Me.continue_btn.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Panel_toolbar1.Setflow_right_align(Me.continue_btn, True)
        Me.continue_btn.ForeColor = System.Drawing.Color.White
        Me.continue_btn.image_color_overlay = False
        Me.continue_btn.Location = New System.Drawing.Point(505, 23)
        Me.continue_btn.MinimumSize = New System.Drawing.Size(135, 41)
        Me.continue_btn.Name = "continue_btn"
        Me.continue_btn.puff = 3
        Me.continue_btn.Size = New System.Drawing.Size(135, 41)
        Me.continue_btn.TabIndex = 3
        Me.continue_btn.Text = "Continue"
        '
        'Panel_toolbar1
        '
        Me.Panel_toolbar1.AutoSize = True
        Me.Panel_toolbar1.BackColor = System.Drawing.Color.Black
        Me.Panel_toolbar1.Controls.Add(Me.send_report_btn)
        Me.Panel_toolbar1.Controls.Add(Me.exit_btn)
        Me.Panel_toolbar1.Controls.Add(Me.continue_btn)
        Me.Panel_toolbar1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel_toolbar1.Location = New System.Drawing.Point(10, 233)
        Me.Panel_toolbar1.Name = "Panel_toolbar1"
        Me.Panel_toolbar1.Padding = New System.Windows.Forms.Padding(0, 20, 0, 0)
        Me.Panel_toolbar1.Size = New System.Drawing.Size(643, 67)
        Me.Panel_toolbar1.TabIndex = 4
        '
        'send_report_btn
        '
        Me.send_report_btn.AutoSize = True
        Me.send_report_btn.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.send_report_btn.ForeColor = System.Drawing.Color.White
        Me.send_report_btn.image_color_overlay = False
        Me.send_report_btn.Location = New System.Drawing.Point(3, 23)
        Me.send_report_btn.MinimumSize = New System.Drawing.Size(135, 41)
        Me.send_report_btn.Name = "send_report_btn"
        Me.send_report_btn.puff = 3
        Me.send_report_btn.Size = New System.Drawing.Size(135, 41)
        Me.send_report_btn.TabIndex = 5
        Me.send_report_btn.Text = "Send report"
        '
        'exit_btn
        '
        Me.exit_btn.AutoSize = True
        Me.exit_btn.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Panel_toolbar1.Setflow_right_align(Me.exit_btn, True)
        Me.exit_btn.ForeColor = System.Drawing.Color.White
        Me.exit_btn.image_color_overlay = False
        Me.exit_btn.Location = New System.Drawing.Point(364, 23)
        Me.exit_btn.MinimumSize = New System.Drawing.Size(135, 41)
        Me.exit_btn.Name = "exit_btn"
        Me.exit_btn.puff = 3
        Me.exit_btn.Size = New System.Drawing.Size(135, 41)
        Me.exit_btn.TabIndex = 4
        Me.exit_btn.Text = "Exit"
        '
        '_error_report
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(663, 310)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Panel_toolbar1)
        Me.Controls.Add(Me.title_label)
        Me.ForeColor = System.Drawing.Color.White
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "_error_report"
        Me.Padding = New System.Windows.Forms.Padding(10)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Error report"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel_toolbar1.ResumeLayout(False)
        Me.Panel_toolbar1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As Core.controls.label
    Friend WithEvents title_label As Core.controls.label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents continue_btn As controls.button
    Friend WithEvents Panel_toolbar1 As controls.panel_toolbar
    Friend WithEvents send_report_btn As controls.button
    Friend WithEvents exit_btn As controls.button
End Class
