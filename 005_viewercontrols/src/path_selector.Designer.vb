<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class path_selector
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.FBD = New System.Windows.Forms.FolderBrowserDialog()
        Me.holder = New core.controls.panel_toolbar()
        Me.path_text = New System.Windows.Forms.TextBox()
        Me.open_bookmarks = New core.controls.button()
        Me.select_button = New core.controls.button()
        Me.holder.SuspendLayout()
        Me.SuspendLayout()
        'holder
        Me.holder.AutoSize = True
        Me.holder.Controls.Add(Me.path_text)
        Me.holder.Controls.Add(Me.open_bookmarks)
        Me.holder.Controls.Add(Me.select_button)
        Me.holder.Dock = System.Windows.Forms.DockStyle.Top
        Me.holder.Location = New System.Drawing.Point(0, 0)
        Me.holder.Margin = New System.Windows.Forms.Padding(0)
        Me.holder.Name = "holder"
        Me.holder.Size = New System.Drawing.Size(538, 34)
        Me.holder.TabIndex = 2
        'path_text
        Me.path_text.BackColor = System.Drawing.SystemColors.Window
        Me.path_text.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.path_text.Location = New System.Drawing.Point(0, 7)
        Me.path_text.Margin = New System.Windows.Forms.Padding(0, 3, 3, 3)
        Me.path_text.MinimumSize = New System.Drawing.Size(200, 2)
        Me.path_text.Name = "path_text"
        Me.path_text.ReadOnly = True
        Me.path_text.Size = New System.Drawing.Size(200, 20)
        Me.path_text.TabIndex = 1
        Me.path_text.WordWrap = False
        'open_bookmarks
        Me.open_bookmarks.image = Global.viewer_controls.My.Resources.Resources.folder_item_64
        Me.open_bookmarks.image_color_overlay = False
        Me.open_bookmarks.Location = New System.Drawing.Point(205, 2)
        Me.open_bookmarks.Margin = New System.Windows.Forms.Padding(2)
        Me.open_bookmarks.Name = "open_bookmarks"
        Me.open_bookmarks.puff = 2
        Me.open_bookmarks.Size = New System.Drawing.Size(40, 30)
        Me.open_bookmarks.TabIndex = 2
        Me.open_bookmarks.triangle_shape = core.controls.button.triangle_direction.down
        'select_button
        Me.select_button.AutoSize = True
        Me.select_button.content_padding = New System.Windows.Forms.Padding(5)
        Me.select_button.image_color_overlay = False
        Me.select_button.Location = New System.Drawing.Point(249, 3)
        Me.select_button.Margin = New System.Windows.Forms.Padding(2, 2, 0, 2)
        Me.select_button.Name = "select_button"
        Me.select_button.puff = 2
        Me.select_button.Size = New System.Drawing.Size(48, 27)
        Me.select_button.TabIndex = 3
        Me.select_button.Text = "select"
        'path_selector
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.Controls.Add(Me.holder)
        Me.Name = "path_selector"
        Me.Size = New System.Drawing.Size(538, 87)
        Me.holder.ResumeLayout(False)
        Me.holder.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents FBD As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents holder As core.controls.panel_toolbar
    Friend WithEvents open_bookmarks As core.controls.button
    Friend WithEvents select_button As core.controls.button
    Private WithEvents path_text As System.Windows.Forms.TextBox

End Class
