<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class form_list_view_filter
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
        Me.Apply = New System.Windows.Forms.Button
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.FileName = New System.Windows.Forms.ComboBox
        Me.CheckBox2 = New System.Windows.Forms.CheckBox
        Me.Off = New System.Windows.Forms.Button
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.Params = New System.Windows.Forms.TextBox
        Me.Param1 = New System.Windows.Forms.ComboBox
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel
        Me.Panel1.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Apply
        '
        Me.Apply.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Apply.Location = New System.Drawing.Point(8, 8)
        Me.Apply.Name = "Apply"
        Me.Apply.Size = New System.Drawing.Size(80, 35)
        Me.Apply.TabIndex = 3
        Me.Apply.Text = "Применить"
        Me.Apply.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.FileName)
        Me.Panel1.Controls.Add(Me.CheckBox2)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(5, 83)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Padding = New System.Windows.Forms.Padding(8)
        Me.Panel1.Size = New System.Drawing.Size(366, 37)
        Me.Panel1.TabIndex = 0
        '
        'FileName
        '
        Me.FileName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FileName.Enabled = False
        Me.FileName.FormattingEnabled = True
        Me.FileName.ItemHeight = 13
        Me.FileName.Location = New System.Drawing.Point(116, 8)
        Me.FileName.Name = "FileName"
        Me.FileName.Size = New System.Drawing.Size(242, 21)
        Me.FileName.TabIndex = 2
        '
        'CheckBox2
        '
        Me.CheckBox2.AutoSize = True
        Me.CheckBox2.Dock = System.Windows.Forms.DockStyle.Left
        Me.CheckBox2.Location = New System.Drawing.Point(8, 8)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(108, 21)
        Me.CheckBox2.TabIndex = 1
        Me.CheckBox2.Text = "по имени файла"
        Me.CheckBox2.UseVisualStyleBackColor = True
        '
        'Off
        '
        Me.Off.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Off.Location = New System.Drawing.Point(94, 8)
        Me.Off.Name = "Off"
        Me.Off.Size = New System.Drawing.Size(80, 35)
        Me.Off.TabIndex = 4
        Me.Off.Text = "Отменить"
        Me.Off.UseVisualStyleBackColor = True
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.Transparent
        Me.Panel3.Controls.Add(Me.Params)
        Me.Panel3.Controls.Add(Me.Param1)
        Me.Panel3.Controls.Add(Me.CheckBox1)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel3.Location = New System.Drawing.Point(5, 5)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Padding = New System.Windows.Forms.Padding(8)
        Me.Panel3.Size = New System.Drawing.Size(366, 78)
        Me.Panel3.TabIndex = 1
        '
        'Params
        '
        Me.Params.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Params.Location = New System.Drawing.Point(112, 29)
        Me.Params.Multiline = True
        Me.Params.Name = "Params"
        Me.Params.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.Params.Size = New System.Drawing.Size(246, 41)
        Me.Params.TabIndex = 0
        '
        'Param1
        '
        Me.Param1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Param1.Enabled = False
        Me.Param1.FormattingEnabled = True
        Me.Param1.ItemHeight = 13
        Me.Param1.Location = New System.Drawing.Point(112, 8)
        Me.Param1.Name = "Param1"
        Me.Param1.Size = New System.Drawing.Size(246, 21)
        Me.Param1.TabIndex = 3
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Checked = True
        Me.CheckBox1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox1.Dock = System.Windows.Forms.DockStyle.Left
        Me.CheckBox1.Location = New System.Drawing.Point(8, 8)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(104, 62)
        Me.CheckBox1.TabIndex = 2
        Me.CheckBox1.Text = "по параметрам"
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.FlowLayoutPanel1.Controls.Add(Me.Apply)
        Me.FlowLayoutPanel1.Controls.Add(Me.Off)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(5, 120)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Padding = New System.Windows.Forms.Padding(5, 5, 0, 5)
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(366, 49)
        Me.FlowLayoutPanel1.TabIndex = 5
        '
        'Filter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(376, 174)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.ForeColor = System.Drawing.Color.White
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Filter"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Фильтр"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Apply As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents FileName As System.Windows.Forms.ComboBox
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents Params As System.Windows.Forms.TextBox
    Friend WithEvents Off As System.Windows.Forms.Button
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents Param1 As System.Windows.Forms.ComboBox
End Class
