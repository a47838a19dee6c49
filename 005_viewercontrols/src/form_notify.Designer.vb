<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class form_notify
	Inherits System.Windows.Forms.Form
	Private components As System.ComponentModel.IContainer

	'''<summary>
	''' Clean up any resources being used.
	'''</summary>
	'''<param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
	'''
	<System.Diagnostics.DebuggerNonUserCode()>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	<System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponent()
		SuspendLayout()
		'
		'form_notify
		'
		AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
		BackColor = Color.White
		ClientSize = New Size(417, 365)
		FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
		MaximizeBox = False
		Name = "form_notify"
		Opacity = 0.6R
		Padding = New Padding(10, 10, 10, 15)
		ShowIcon = False
		ShowInTaskbar = False
		SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
		StartPosition = FormStartPosition.Manual
		Text = "umform"
		TopMost = True
		ResumeLayout(False)
	End Sub
End Class
