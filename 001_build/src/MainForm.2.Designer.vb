<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MainForm

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    Private components As System.ComponentModel.IContainer
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.view = New viewer_controls.bitmap_view()
        Me.SuspendLayout()
        '
        'view
        '
        Me.view.additional_horizontal_gesture_image_panning = True
        Me.view.AllowDrop = True
        Me.view.auto_scale = True
        Me.view.BackColor = System.Drawing.Color.FromArgb(CType(CType(34, Byte), Integer), CType(CType(34, Byte), Integer), CType(CType(34, Byte), Integer))
        Me.view.Dock = System.Windows.Forms.DockStyle.Fill
        Me.view.ForeColor = System.Drawing.Color.White
        Me.view.fullscreen = False
        Me.view.gistorgam_control = Nothing
        Me.view.image_scale = 1.0!
        Me.view.Location = New System.Drawing.Point(0, 0)
        Me.view.Margin = New System.Windows.Forms.Padding(5)
        Me.view.Name = "view"
        Me.view.preview_control = Nothing
        Me.view.Size = New System.Drawing.Size(584, 518)
        Me.view.TabIndex = 0
        '
        'MainForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(34, Byte), Integer), CType(CType(34, Byte), Integer), CType(CType(34, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(584, 518)
        Me.Controls.Add(Me.view)
        Me.ForeColor = System.Drawing.Color.White
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MinimumSize = New System.Drawing.Size(450, 337)
        Me.Name = "MainForm"
        Me.Text = "С"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents view As viewer_controls.bitmap_view

End Class
