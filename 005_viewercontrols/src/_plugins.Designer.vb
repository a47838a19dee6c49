<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class _plugins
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
        Me.plugins_list_view = New viewer_controls.list_view_checks()
        Me.plugins_toolbar = New core.controls.panel_toolbar()
        Me.plugins_refresh = New core.controls.button()
        Me.plugins_toolbar.SuspendLayout()
        Me.SuspendLayout()
        '
        'plugins_list_view
        '
        Me.plugins_list_view.alter_colors = False
        Me.plugins_list_view.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.plugins_list_view.disable_name_localization = True
        Me.plugins_list_view.Dock = System.Windows.Forms.DockStyle.Fill
        Me.plugins_list_view.multi_select = False
        Me.plugins_list_view.Location = New System.Drawing.Point(0, 36)
        Me.plugins_list_view.Name = "plugins_list_view"
        Me.plugins_list_view.Size = New System.Drawing.Size(556, 325)
        Me.plugins_list_view.TabIndex = 1
        '
        'plugins_toolbar
        '
        Me.plugins_toolbar.AutoSize = True
        Me.plugins_toolbar.Controls.Add(Me.plugins_refresh)
        Me.plugins_toolbar.Dock = System.Windows.Forms.DockStyle.Top
        Me.plugins_toolbar.Location = New System.Drawing.Point(0, 0)
        Me.plugins_toolbar.Margin = New System.Windows.Forms.Padding(0)
        Me.plugins_toolbar.Name = "plugins_toolbar"
        Me.plugins_toolbar.Size = New System.Drawing.Size(556, 36)
        Me.plugins_toolbar.TabIndex = 0
        '
        'plugins_refresh
        '
        Me.plugins_refresh.content_padding = New System.Windows.Forms.Padding(4)
        Me.plugins_toolbar.Setflow_right_align(Me.plugins_refresh, True)
        Me.plugins_refresh.ForeColor = System.Drawing.SystemColors.GrayText
        Me.plugins_refresh.image = Global.viewer_controls.My.Resources.Resources.refresh_64
        Me.plugins_refresh.image_color_overlay = True
        Me.plugins_refresh.Location = New System.Drawing.Point(523, 3)
        Me.plugins_refresh.Name = "plugins_refresh"
        Me.plugins_refresh.puff = 2
        Me.plugins_refresh.Size = New System.Drawing.Size(30, 30)
        Me.plugins_refresh.TabIndex = 2
        Me.plugins_refresh.tool_tip_text = "Reload plugins"
        '
        '_plugins
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.Controls.Add(Me.plugins_list_view)
        Me.Controls.Add(Me.plugins_toolbar)
        Me.Name = "_plugins"
        Me.Size = New System.Drawing.Size(556, 361)
        Me.plugins_toolbar.ResumeLayout(False)
        Me.plugins_toolbar.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents plugins_list_view As viewer_controls.list_view_checks
    Friend WithEvents plugins_toolbar As core.controls.panel_toolbar
    Friend WithEvents plugins_refresh As core.controls.button
End Class
