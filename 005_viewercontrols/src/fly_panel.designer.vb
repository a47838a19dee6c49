<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fly_panel
    Inherits System.Windows.Forms.Panel

    'Форма переопределяет dispose для очистки списка компонентов.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not DesignMode AndAlso instances IsNot Nothing AndAlso instances.Contains(Me) Then
            instances.Remove(Me)
        End If
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Visible = False
            If myform IsNot Nothing Then
                myform.Close()
            End If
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
        Me.Header = New System.Windows.Forms.PictureBox()
        CType(Me.Header, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Header
        '
        Me.Header.Dock = System.Windows.Forms.DockStyle.Top
        Me.Header.Location = New System.Drawing.Point(1, 1)
        Me.Header.Name = "Header"
        Me.Header.Size = New System.Drawing.Size(307, 23)
        Me.Header.TabIndex = 0
        Me.Header.TabStop = False
        '
        'FlyPanel
        '
        Me.BackColor = System.Drawing.Color.DarkGray
        Me.Controls.Add(Me.Header)
        Me.ForeColor = System.Drawing.Color.White
        Me.Size = New System.Drawing.Size(309, 212)
        CType(Me.Header, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Header As System.Windows.Forms.PictureBox
End Class
