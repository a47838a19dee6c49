Namespace controls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class tab_selector_converter
    Inherits panel_settings

    'Form переопределяет dispose для очистки списка компонентов.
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
        Me.selection_base = New button()
        Me.SuspendLayout()
        '
        'selection_base
        '
        Me.selection_base.additional_inner_button_active_tint = 64
        Me.selection_base.additional_inner_button_cursor = System.Windows.Forms.Cursors.Default
        Me.selection_base.additional_inner_button_inactive_tint = 217
        Me.selection_base.additional_inner_button_size = 10
        Me.selection_base.AutoSize = True
        Me.selection_base.BackColor = System.Drawing.SystemColors.Control
        Me.selection_base.color_scale = -1!
        Me.selection_base.content_align = System.Drawing.ContentAlignment.MiddleLeft
        Me.selection_base.content_padding = New System.Windows.Forms.Padding(10, 10, 20, 10)
        Me.selection_base.DialogResult = System.Windows.Forms.DialogResult.None
        Me.selection_base.image = Nothing
        Me.selection_base.Location = New System.Drawing.Point(0, 0)
        Me.selection_base.Margin = New System.Windows.Forms.Padding(0)
        Me.selection_base.Name = "selection_base"
        Me.selection_base.progress = 0!
        Me.selection_base.puff = 0
        Me.selection_base.redefine_parent_back_color = System.Drawing.Color.Empty
        Me.selection_base.Size = New System.Drawing.Size(306, 33)
        Me.selection_base.TabIndex = 0
        Me.selection_base.Text = "tab_selector"
        Me.selection_base.tool_tip_text = Nothing
        Me.selection_base.Visible = False
        '
        'tab_selector_converter
        '
        Me.Controls.Add(Me.selection_base)
        Me.Size = New System.Drawing.Size(306, 402)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents selection_base As button

End Class
End Namespace
