<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class camera_profile_editor
    Inherits System.Windows.Forms.Form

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(camera_profile_editor))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cameras_box = New System.Windows.Forms.ComboBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.mimes_box = New System.Windows.Forms.ComboBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tag_cor = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.val_cor = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.newtag_cor = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.newval_cor = New System.Windows.Forms.TextBox()
        Me.save_cor = New System.Windows.Forms.Button()
        Me.delete_cor = New System.Windows.Forms.Button()
        Me.corrections = New System.Windows.Forms.ListBox()
        Me.Splitter1 = New System.Windows.Forms.Splitter()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.values = New System.Windows.Forms.ListBox()
        Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.tag_val = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.val_val = New System.Windows.Forms.TextBox()
        Me.save_val = New System.Windows.Forms.Button()
        Me.delete_val = New System.Windows.Forms.Button()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.save_file = New System.Windows.Forms.Button()
        Me.close_button = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.FlowLayoutPanel2.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cameras_box)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Top
        Me.GroupBox1.Location = New System.Drawing.Point(5, 5)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(693, 44)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "CAMERA"
        '
        'cameras_box
        '
        Me.cameras_box.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.cameras_box.FormattingEnabled = True
        Me.cameras_box.Location = New System.Drawing.Point(3, 20)
        Me.cameras_box.Name = "cameras_box"
        Me.cameras_box.Size = New System.Drawing.Size(687, 21)
        Me.cameras_box.TabIndex = 0
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.mimes_box)
        Me.GroupBox2.Dock = System.Windows.Forms.DockStyle.Top
        Me.GroupBox2.Location = New System.Drawing.Point(5, 49)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(693, 44)
        Me.GroupBox2.TabIndex = 0
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "FILE MIME TYPE"
        '
        'mimes_box
        '
        Me.mimes_box.Dock = System.Windows.Forms.DockStyle.Fill
        Me.mimes_box.FormattingEnabled = True
        Me.mimes_box.Location = New System.Drawing.Point(3, 16)
        Me.mimes_box.Name = "mimes_box"
        Me.mimes_box.Size = New System.Drawing.Size(687, 21)
        Me.mimes_box.TabIndex = 1
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Panel1.Controls.Add(Me.GroupBox3)
        Me.Panel1.Controls.Add(Me.Splitter1)
        Me.Panel1.Controls.Add(Me.GroupBox4)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(5, 93)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Padding = New System.Windows.Forms.Padding(10)
        Me.Panel1.Size = New System.Drawing.Size(693, 454)
        Me.Panel1.TabIndex = 1
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.FlowLayoutPanel1)
        Me.GroupBox3.Controls.Add(Me.corrections)
        Me.GroupBox3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox3.ForeColor = System.Drawing.Color.White
        Me.GroupBox3.Location = New System.Drawing.Point(10, 10)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Padding = New System.Windows.Forms.Padding(6)
        Me.GroupBox3.Size = New System.Drawing.Size(338, 434)
        Me.GroupBox3.TabIndex = 0
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "CORRECTIONS"
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.AutoSize = True
        Me.FlowLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.FlowLayoutPanel1.Controls.Add(Me.Label1)
        Me.FlowLayoutPanel1.Controls.Add(Me.tag_cor)
        Me.FlowLayoutPanel1.Controls.Add(Me.Label2)
        Me.FlowLayoutPanel1.Controls.Add(Me.val_cor)
        Me.FlowLayoutPanel1.Controls.Add(Me.Label5)
        Me.FlowLayoutPanel1.Controls.Add(Me.Label3)
        Me.FlowLayoutPanel1.Controls.Add(Me.newtag_cor)
        Me.FlowLayoutPanel1.Controls.Add(Me.Label4)
        Me.FlowLayoutPanel1.Controls.Add(Me.newval_cor)
        Me.FlowLayoutPanel1.Controls.Add(Me.save_cor)
        Me.FlowLayoutPanel1.Controls.Add(Me.delete_cor)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(6, 122)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(326, 306)
        Me.FlowLayoutPanel1.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(29, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "TAG"
        '
        'tag_cor
        '
        Me.FlowLayoutPanel1.SetFlowBreak(Me.tag_cor, True)
        Me.tag_cor.Location = New System.Drawing.Point(38, 3)
        Me.tag_cor.Name = "tag_cor"
        Me.tag_cor.Size = New System.Drawing.Size(150, 20)
        Me.tag_cor.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 26)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(42, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "VALUE"
        '
        'val_cor
        '
        Me.FlowLayoutPanel1.SetFlowBreak(Me.val_cor, True)
        Me.val_cor.Location = New System.Drawing.Point(51, 29)
        Me.val_cor.Name = "val_cor"
        Me.val_cor.Size = New System.Drawing.Size(150, 20)
        Me.val_cor.TabIndex = 3
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.FlowLayoutPanel1.SetFlowBreak(Me.Label5, True)
        Me.Label5.Location = New System.Drawing.Point(3, 52)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(145, 13)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "CORRECTION ACTION SET"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(3, 65)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(36, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "TAGS"
        '
        'newtag_cor
        '
        Me.FlowLayoutPanel1.SetFlowBreak(Me.newtag_cor, True)
        Me.newtag_cor.Location = New System.Drawing.Point(45, 68)
        Me.newtag_cor.Multiline = True
        Me.newtag_cor.Name = "newtag_cor"
        Me.newtag_cor.Size = New System.Drawing.Size(250, 100)
        Me.newtag_cor.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(3, 171)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(49, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "VALUES"
        '
        'newval_cor
        '
        Me.FlowLayoutPanel1.SetFlowBreak(Me.newval_cor, True)
        Me.newval_cor.Location = New System.Drawing.Point(58, 174)
        Me.newval_cor.Multiline = True
        Me.newval_cor.Name = "newval_cor"
        Me.newval_cor.Size = New System.Drawing.Size(237, 100)
        Me.newval_cor.TabIndex = 7
        '
        'save_cor
        '
        Me.save_cor.ForeColor = System.Drawing.SystemColors.ControlText
        Me.save_cor.Location = New System.Drawing.Point(3, 280)
        Me.save_cor.Name = "save_cor"
        Me.save_cor.Size = New System.Drawing.Size(75, 23)
        Me.save_cor.TabIndex = 9
        Me.save_cor.Text = "SAVE"
        Me.save_cor.UseVisualStyleBackColor = True
        '
        'delete_cor
        '
        Me.delete_cor.ForeColor = System.Drawing.SystemColors.ControlText
        Me.delete_cor.Location = New System.Drawing.Point(84, 280)
        Me.delete_cor.Name = "delete_cor"
        Me.delete_cor.Size = New System.Drawing.Size(75, 23)
        Me.delete_cor.TabIndex = 10
        Me.delete_cor.Text = "DELETE"
        Me.delete_cor.UseVisualStyleBackColor = True
        '
        'corrections
        '
        Me.corrections.Dock = System.Windows.Forms.DockStyle.Fill
        Me.corrections.FormattingEnabled = True
        Me.corrections.Location = New System.Drawing.Point(6, 19)
        Me.corrections.Name = "corrections"
        Me.corrections.Size = New System.Drawing.Size(326, 409)
        Me.corrections.TabIndex = 2
        '
        'Splitter1
        '
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Right
        Me.Splitter1.Location = New System.Drawing.Point(348, 10)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(12, 434)
        Me.Splitter1.TabIndex = 1
        Me.Splitter1.TabStop = False
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.values)
        Me.GroupBox4.Controls.Add(Me.FlowLayoutPanel2)
        Me.GroupBox4.Dock = System.Windows.Forms.DockStyle.Right
        Me.GroupBox4.ForeColor = System.Drawing.Color.White
        Me.GroupBox4.Location = New System.Drawing.Point(360, 10)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Padding = New System.Windows.Forms.Padding(6)
        Me.GroupBox4.Size = New System.Drawing.Size(323, 434)
        Me.GroupBox4.TabIndex = 2
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "VALUES"
        '
        'values
        '
        Me.values.Dock = System.Windows.Forms.DockStyle.Fill
        Me.values.FormattingEnabled = True
        Me.values.Location = New System.Drawing.Point(6, 19)
        Me.values.Name = "values"
        Me.values.Size = New System.Drawing.Size(311, 248)
        Me.values.TabIndex = 5
        '
        'FlowLayoutPanel2
        '
        Me.FlowLayoutPanel2.AutoSize = True
        Me.FlowLayoutPanel2.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.FlowLayoutPanel2.Controls.Add(Me.Label6)
        Me.FlowLayoutPanel2.Controls.Add(Me.tag_val)
        Me.FlowLayoutPanel2.Controls.Add(Me.Label7)
        Me.FlowLayoutPanel2.Controls.Add(Me.val_val)
        Me.FlowLayoutPanel2.Controls.Add(Me.save_val)
        Me.FlowLayoutPanel2.Controls.Add(Me.delete_val)
        Me.FlowLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FlowLayoutPanel2.Location = New System.Drawing.Point(6, 267)
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        Me.FlowLayoutPanel2.Size = New System.Drawing.Size(311, 161)
        Me.FlowLayoutPanel2.TabIndex = 4
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(3, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(29, 13)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "TAG"
        '
        'tag_val
        '
        Me.FlowLayoutPanel2.SetFlowBreak(Me.tag_val, True)
        Me.tag_val.Location = New System.Drawing.Point(38, 3)
        Me.tag_val.Name = "tag_val"
        Me.tag_val.Size = New System.Drawing.Size(150, 20)
        Me.tag_val.TabIndex = 1
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(3, 26)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(42, 13)
        Me.Label7.TabIndex = 2
        Me.Label7.Text = "VALUE"
        '
        'val_val
        '
        Me.FlowLayoutPanel2.SetFlowBreak(Me.val_val, True)
        Me.val_val.Location = New System.Drawing.Point(51, 29)
        Me.val_val.Multiline = True
        Me.val_val.Name = "val_val"
        Me.val_val.Size = New System.Drawing.Size(250, 100)
        Me.val_val.TabIndex = 3
        '
        'save_val
        '
        Me.save_val.ForeColor = System.Drawing.SystemColors.ControlText
        Me.save_val.Location = New System.Drawing.Point(3, 135)
        Me.save_val.Name = "save_val"
        Me.save_val.Size = New System.Drawing.Size(75, 23)
        Me.save_val.TabIndex = 9
        Me.save_val.Text = "SAVE"
        Me.save_val.UseVisualStyleBackColor = True
        '
        'delete_val
        '
        Me.delete_val.ForeColor = System.Drawing.SystemColors.ControlText
        Me.delete_val.Location = New System.Drawing.Point(84, 135)
        Me.delete_val.Name = "delete_val"
        Me.delete_val.Size = New System.Drawing.Size(75, 23)
        Me.delete_val.TabIndex = 11
        Me.delete_val.Text = "DELETE"
        Me.delete_val.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.Button1)
        Me.Panel2.Controls.Add(Me.save_file)
        Me.Panel2.Controls.Add(Me.close_button)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel2.Location = New System.Drawing.Point(5, 547)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Padding = New System.Windows.Forms.Padding(5)
        Me.Panel2.Size = New System.Drawing.Size(693, 49)
        Me.Panel2.TabIndex = 2
        '
        'Button1
        '
        Me.Button1.Dock = System.Windows.Forms.DockStyle.Left
        Me.Button1.Location = New System.Drawing.Point(5, 5)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 39)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "CLEAR"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'save_file
        '
        Me.save_file.Dock = System.Windows.Forms.DockStyle.Right
        Me.save_file.Location = New System.Drawing.Point(538, 5)
        Me.save_file.Name = "save_file"
        Me.save_file.Size = New System.Drawing.Size(75, 39)
        Me.save_file.TabIndex = 1
        Me.save_file.Text = "SAVE AS..."
        Me.save_file.UseVisualStyleBackColor = True
        '
        'close_button
        '
        Me.close_button.Dock = System.Windows.Forms.DockStyle.Right
        Me.close_button.Location = New System.Drawing.Point(613, 5)
        Me.close_button.Name = "close_button"
        Me.close_button.Size = New System.Drawing.Size(75, 39)
        Me.close_button.TabIndex = 0
        Me.close_button.Text = "CLOSE"
        Me.close_button.UseVisualStyleBackColor = True
        '
        'camera_profile_editor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(703, 601)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Panel2)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "camera_profile_editor"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.Text = "viewer_core / camera profile editor"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.FlowLayoutPanel2.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cameras_box As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents mimes_box As System.Windows.Forms.ComboBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tag_cor As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents val_cor As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents newtag_cor As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents newval_cor As System.Windows.Forms.TextBox
    Friend WithEvents save_cor As System.Windows.Forms.Button
    Friend WithEvents corrections As System.Windows.Forms.ListBox
    Friend WithEvents FlowLayoutPanel2 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents tag_val As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents val_val As System.Windows.Forms.TextBox
    Friend WithEvents save_val As System.Windows.Forms.Button
    Friend WithEvents delete_val As System.Windows.Forms.Button
    Friend WithEvents delete_cor As System.Windows.Forms.Button
    Friend WithEvents values As System.Windows.Forms.ListBox
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents save_file As System.Windows.Forms.Button
    Friend WithEvents close_button As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
End Class
