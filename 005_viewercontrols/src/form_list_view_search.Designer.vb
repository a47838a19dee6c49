<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class form_list_view_search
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
        Dim Resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(form_list_view_search))
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.GO_back = New System.Windows.Forms.ToolStripButton()
        Me.SearchText = New System.Windows.Forms.ToolStripComboBox()
        Me.GO_forward = New System.Windows.Forms.ToolStripButton()
        Me.ToolStrip2 = New System.Windows.Forms.ToolStrip()
        Me.InNames = New System.Windows.Forms.ToolStripButton()
        Me.InAll = New System.Windows.Forms.ToolStripButton()
        Me.WaitBox = New System.Windows.Forms.PictureBox()
        Me.ToolStrip1.SuspendLayout()
        Me.ToolStrip2.SuspendLayout()
        CType(Me.WaitBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ToolStrip1
        '
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GO_back, Me.SearchText, Me.GO_forward})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Padding = New System.Windows.Forms.Padding(5, 3, 1, 3)
        Me.ToolStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.ToolStrip1.Size = New System.Drawing.Size(233, 34)
        Me.ToolStrip1.TabIndex = 0
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'GO_back
        '
        Me.GO_back.AutoSize = False
        Me.GO_back.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.GO_back.Image = CType(Resources.GetObject("GO_back.Image"), System.Drawing.Image)
        Me.GO_back.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.GO_back.Name = "GO_back"
        Me.GO_back.Size = New System.Drawing.Size(25, 25)
        Me.GO_back.ToolTipText = "Найти ранее"
        '
        'SearchText
        '
        Me.SearchText.AutoSize = False
        Me.SearchText.Name = "SearchText"
        Me.SearchText.Size = New System.Drawing.Size(160, 23)
        '
        'GO_forward
        '
        Me.GO_forward.AutoSize = False
        Me.GO_forward.AutoToolTip = False
        Me.GO_forward.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.GO_forward.Image = CType(Resources.GetObject("GO_forward.Image"), System.Drawing.Image)
        Me.GO_forward.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.GO_forward.Name = "GO_forward"
        Me.GO_forward.Size = New System.Drawing.Size(25, 25)
        Me.GO_forward.ToolTipText = "Найти далее"
        '
        'ToolStrip2
        '
        Me.ToolStrip2.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InNames, Me.InAll})
        Me.ToolStrip2.Location = New System.Drawing.Point(0, 34)
        Me.ToolStrip2.Name = "ToolStrip2"
        Me.ToolStrip2.Padding = New System.Windows.Forms.Padding(5, 3, 1, 8)
        Me.ToolStrip2.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.ToolStrip2.Size = New System.Drawing.Size(233, 40)
        Me.ToolStrip2.TabIndex = 1
        Me.ToolStrip2.Text = "ToolStrip2"
        '
        'InNames
        '
        Me.InNames.AutoSize = False
        Me.InNames.AutoToolTip = False
        Me.InNames.Checked = True
        Me.InNames.CheckState = System.Windows.Forms.CheckState.Checked
        Me.InNames.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.InNames.Image = CType(Resources.GetObject("InNames.Image"), System.Drawing.Image)
        Me.InNames.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.InNames.Name = "InNames"
        Me.InNames.Size = New System.Drawing.Size(75, 26)
        Me.InNames.Text = "имя файла"
        '
        'InAll
        '
        Me.InAll.AutoSize = False
        Me.InAll.AutoToolTip = False
        Me.InAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.InAll.Image = CType(Resources.GetObject("InAll.Image"), System.Drawing.Image)
        Me.InAll.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.InAll.Name = "InAll"
        Me.InAll.Size = New System.Drawing.Size(94, 26)
        Me.InAll.Text = "параметры"
        '
        'WaitBox
        '
        Me.WaitBox.BackColor = System.Drawing.Color.White
        Me.WaitBox.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.WaitBox.Image = CType(Resources.GetObject("WaitBox.Image"), System.Drawing.Image)
        Me.WaitBox.Location = New System.Drawing.Point(269, 3)
        Me.WaitBox.Name = "WaitBox"
        Me.WaitBox.Size = New System.Drawing.Size(68, 60)
        Me.WaitBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.WaitBox.TabIndex = 2
        Me.WaitBox.TabStop = False
        Me.WaitBox.Visible = False
        '
        'Search
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(233, 71)
        Me.Controls.Add(Me.WaitBox)
        Me.Controls.Add(Me.ToolStrip2)
        Me.Controls.Add(Me.ToolStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.KeyPreview = True
        Me.MaximumSize = New System.Drawing.Size(1024, 105)
        Me.MinimumSize = New System.Drawing.Size(202, 105)
        Me.Name = "Search"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Поиск"
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ToolStrip2.ResumeLayout(False)
        Me.ToolStrip2.PerformLayout()
        CType(Me.WaitBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStrip2 As System.Windows.Forms.ToolStrip
    Friend WithEvents SearchText As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents WaitBox As System.Windows.Forms.PictureBox
    Friend WithEvents GO_back As System.Windows.Forms.ToolStripButton
    Friend WithEvents GO_forward As System.Windows.Forms.ToolStripButton
    Friend WithEvents InNames As System.Windows.Forms.ToolStripButton
    Friend WithEvents InAll As System.Windows.Forms.ToolStripButton
End Class
