<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class _about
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

    Friend WithEvents OKButton As core.controls.button
    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.OKButton = New core.controls.button()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.TextBoxDescription = New core.controls.label()
        Me.LabelCopyright = New core.controls.label()
        Me.LabelVersion = New core.controls.label()
        Me.product_name = New core.controls.label()
        Me.flow_panel = New core.controls.panel_toolbar()
        Me.flow_panel.SuspendLayout()
        Me.SuspendLayout()
        '
        'OKButton
        '
        Me.OKButton.AutoSize = True
        Me.OKButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(31, Byte), Integer))
        Me.OKButton.content_padding = New System.Windows.Forms.Padding(25, 8, 25, 8)
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.flow_panel.Setflow_right_align(Me.OKButton, True)
        Me.OKButton.image_color_overlay = False
        Me.OKButton.Location = New System.Drawing.Point(572, 122)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.puff = 2
        Me.OKButton.Size = New System.Drawing.Size(75, 33)
        Me.OKButton.TabIndex = 0
        Me.OKButton.Text = "ОК"
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.BackColor = System.Drawing.Color.Transparent
        Me.LinkLabel1.LinkColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(200, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.LinkLabel1.Location = New System.Drawing.Point(10, 132)
        Me.LinkLabel1.Margin = New System.Windows.Forms.Padding(10)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(184, 13)
        Me.LinkLabel1.TabIndex = 1
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "http://soft.rallatra.com/wview_c"
        '
        'TextBoxDescription
        '
        Me.TextBoxDescription.AutoSize = True
        Me.TextBoxDescription.BackColor = System.Drawing.Color.Transparent
        Me.flow_panel.Setflow_new_line(Me.TextBoxDescription, True)
        Me.TextBoxDescription.Location = New System.Drawing.Point(6, 64)
        Me.TextBoxDescription.Margin = New System.Windows.Forms.Padding(6, 3, 3, 3)
        Me.TextBoxDescription.Name = "TextBoxDescription"
        Me.TextBoxDescription.Size = New System.Drawing.Size(466, 52)
        Me.TextBoxDescription.TabIndex = 0
        Me.TextBoxDescription.Text = "Описание:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(Во время выполнения текст подписи будет заменен информацией" & _
    " о сборке приложения." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Настроить эту информацию можно в области "
        Me.TextBoxDescription.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        '
        'LabelCopyright
        '
        Me.LabelCopyright.AutoSize = True
        Me.LabelCopyright.BackColor = System.Drawing.Color.Transparent
        Me.flow_panel.Setflow_new_line(Me.LabelCopyright, True)
        Me.LabelCopyright.Location = New System.Drawing.Point(6, 42)
        Me.LabelCopyright.Margin = New System.Windows.Forms.Padding(6, 0, 3, 0)
        Me.LabelCopyright.Name = "LabelCopyright"
        Me.LabelCopyright.Padding = New System.Windows.Forms.Padding(3)
        Me.LabelCopyright.Size = New System.Drawing.Size(100, 19)
        Me.LabelCopyright.TabIndex = 0
        Me.LabelCopyright.Text = "Авторские права"
        Me.LabelCopyright.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.LabelCopyright.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        '
        'LabelVersion
        '
        Me.LabelVersion.AutoSize = True
        Me.LabelVersion.BackColor = System.Drawing.Color.Transparent
        Me.flow_panel.Setflow_new_line(Me.LabelVersion, True)
        Me.LabelVersion.Location = New System.Drawing.Point(6, 19)
        Me.LabelVersion.Margin = New System.Windows.Forms.Padding(6, 0, 3, 0)
        Me.LabelVersion.Name = "LabelVersion"
        Me.LabelVersion.Padding = New System.Windows.Forms.Padding(3)
        Me.LabelVersion.Size = New System.Drawing.Size(48, 23)
        Me.LabelVersion.TabIndex = 0
        Me.LabelVersion.Text = "Версия"
        Me.LabelVersion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.LabelVersion.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Me.LabelVersion.UseCompatibleTextRendering = True
        '
        'product_name
        '
        Me.product_name.AutoSize = True
        Me.product_name.BackColor = System.Drawing.Color.Transparent
        Me.product_name.Location = New System.Drawing.Point(6, 0)
        Me.product_name.Margin = New System.Windows.Forms.Padding(6, 0, 3, 0)
        Me.product_name.Name = "product_name"
        Me.product_name.Padding = New System.Windows.Forms.Padding(3)
        Me.product_name.Size = New System.Drawing.Size(84, 19)
        Me.product_name.TabIndex = 0
        Me.product_name.Text = "Имя продукта"
        Me.product_name.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.product_name.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        '
        'flow_panel
        '
        Me.flow_panel.AutoSize = True
        Me.flow_panel.BackColor = System.Drawing.Color.Transparent
        Me.flow_panel.Controls.Add(Me.product_name)
        Me.flow_panel.Controls.Add(Me.LabelVersion)
        Me.flow_panel.Controls.Add(Me.LabelCopyright)
        Me.flow_panel.Controls.Add(Me.TextBoxDescription)
        Me.flow_panel.Controls.Add(Me.LinkLabel1)
        Me.flow_panel.Controls.Add(Me.OKButton)
        Me.flow_panel.Dock = System.Windows.Forms.DockStyle.Top
        Me.flow_panel.Location = New System.Drawing.Point(20, 20)
        Me.flow_panel.Name = "flow_panel"
        Me.flow_panel.Size = New System.Drawing.Size(650, 158)
        Me.flow_panel.TabIndex = 3
        '
        '_about
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(31, Byte), Integer))
        Me.BackgroundImage = My.Resources.Resources.about
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.CancelButton = Me.OKButton
        Me.ClientSize = New System.Drawing.Size(690, 442)
        Me.Controls.Add(Me.flow_panel)
        Me.DoubleBuffered = True
        Me.ForeColor = System.Drawing.Color.White
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "_about"
        Me.Padding = New System.Windows.Forms.Padding(20)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "About"
        Me.flow_panel.ResumeLayout(False)
        Me.flow_panel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents product_name As core.controls.label
    Friend WithEvents LabelVersion As core.controls.label
    Friend WithEvents TextBoxDescription As core.controls.label
    Friend WithEvents LabelCopyright As core.controls.label
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents flow_panel As core.controls.panel_toolbar
End Class
