<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class list_view_checks
    Inherits System.Windows.Forms.UserControl

    'Пользовательский элемент управления (UserControl) переопределяет метод Dispose для очистки списка компонентов.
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
        Me.face = New viewer_controls.fast_image_output()
        Me.scrollY = New core.controls.scrollbar()
        CType(Me.face, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'face
        '
        Me.face.Dock = System.Windows.Forms.DockStyle.Fill
        Me.face.Location = New System.Drawing.Point(0, 0)
        Me.face.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.face.Name = "view_control"
        Me.face.Size = New System.Drawing.Size(507, 264)
        Me.face.TabIndex = 3
        '
        'scrollY
        '
        Me.scrollY.bar_size = 0.3!
        Me.scrollY.Dock = System.Windows.Forms.DockStyle.Right
        Me.scrollY.int_value = 0
        Me.scrollY.large_change = 0.1!
        Me.scrollY.Location = New System.Drawing.Point(507, 0)
        Me.scrollY.maximum_value = 1.0!
        Me.scrollY.minimum_value = 0!
        Me.scrollY.Name = "scrollY"
        Me.scrollY.scroll_type = core.controls.scrollbar.scrollbar_type.vertical
        Me.scrollY.Size = New System.Drawing.Size(20, 264)
        Me.scrollY.small_change = 0.01!
        Me.scrollY.TabIndex = 4
        Me.scrollY.TabStop = False
        Me.scrollY.Text = "ScrollY"
        Me.scrollY.value = 0!
        '
        'list_view_checks
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.Controls.Add(Me.face)
        Me.Controls.Add(Me.scrollY)
        Me.Name = "list_view_checks"
        Me.Size = New System.Drawing.Size(527, 264)
        CType(Me.face, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents face As viewer_controls.fast_image_output
    Friend WithEvents scrollY As core.controls.scrollbar

End Class
