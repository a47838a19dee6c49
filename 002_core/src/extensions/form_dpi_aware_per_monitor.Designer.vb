Namespace extensions
Partial Class form_dpi_aware_per_monitor

    Private Sub InitializeComponent()
        SuspendLayout()
        '
        'form_dpi_aware_per_monitor
        '
        ClientSize = New System.Drawing.Size(284, 261)
        Name = "form_dpi_aware_per_monitor"
        ResumeLayout(False)

    End Sub
End Class
End Namespace
