' About dialog that fills in its labels when constructed and fits its own size when loaded. The
' version label lists each assembly loaded from the startup folder, one per line, as the file name
' padded to 30 characters followed by its file version. The label uses a monospace font, so the
' versions line up in one column. On Load the form is widened so the product title fits on one
' line, and its height is cut to end at the bottom of the flow panel. It is then centred on its
' parent.
Imports core.extensions

Public NotInheritable Class _about
    Inherits core.extensions.form_dpi_aware_per_monitor

    Public Sub New()

        ' Вызов является обязательным для конструктора.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        Dim n As String = app.wview_c_app.full_title
        product_name.Text = n

        LabelVersion.Text = get_assemblies_versions()
        LabelCopyright.Text = My.Application.Info.Copyright
        TextBoxDescription.Text = My.Application.Info.Description

        product_name.Font = viewer_controls.viewer_controls_globals.inter_font(20)
        LabelCopyright.Font = viewer_controls.viewer_controls_globals.inter_font(10)
        LabelVersion.Font = New Font(FontFamily.GenericMonospace, 10.0!)
        Font = New Font(SystemFonts.DefaultFont.FontFamily, 10.0!)
        core.globals.localize(Me)

    End Sub
    Private Function get_assemblies_versions() As String
        Dim sb As New System.Text.StringBuilder
        Dim AllAssemblies As Reflection.Assembly() = AppDomain.CurrentDomain.GetAssemblies()
        Dim path As String = Application.StartupPath
        ' Only assemblies whose location starts with the startup path are listed. An assembly
        ' whose location or file version cannot be read throws, for example through
        ' FileVersion.ToString on Nothing, and the empty Catch skips it.
        For Each current As Reflection.Assembly In AllAssemblies
            Try
                If current.Location.StartsWith(path) Then
                    sb.AppendLine(System.IO.Path.GetFileName(current.Location).PadRight(30) & Diagnostics.FileVersionInfo.GetVersionInfo(current.Location).FileVersion.ToString)
                End If
            Catch ex As Exception
            End Try
        Next current
        Return sb.ToString
    End Function

    Private Sub OKButton_Click(sender As Object, e As System.EventArgs) Handles OKButton.Click
        Me.Close()
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        core.globals.open_http(LinkLabel1.Text)
    End Sub

    Private Sub LabelProductName_DoubleClick(sender As Object, e As System.EventArgs) Handles product_name.DoubleClick
    End Sub

    Private Sub _about_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' Size - ClientSize is the width and height of the window frame. Adding it turns the
        ' wanted client size into an outer size, here a client area at the minimum width and 1000
        ' pixels high.
        MinimumSize = New Drawing.Size(calc_min_width, 0)
        Size = Size - ClientSize + New Drawing.Size(calc_min_width, 1000)
        ' The client area widens to the panel's widest line; the height is then that of the laid-out
        ' top panel (Mono's form preferred size leaves out top-docked controls and the minimum size).
        ClientSize = New Drawing.Size(Math.Max(ClientSize.Width, flow_panel.GetPreferredSize(Drawing.Size.Empty).Width + Padding.Horizontal), ClientSize.Height)
        ' The outer height is set so the client area ends exactly at the flow panel's bottom plus
        ' the form's bottom padding.
        Size = Size - ClientSize + New Drawing.Size(ClientSize.Width, flow_panel.Bottom + Padding.Bottom)
        Me.prepare_form()
        CenterToParent()
    End Sub

    Private Function calc_min_width() As Integer
        Using sf As New StringFormat(StringFormatFlags.NoClip Or StringFormatFlags.NoWrap)
            ' Width of the title measured without wrapping or clipping, plus 1 pixel for rounding,
            ' plus the label's margin and padding, the panel's padding, the frame width and the
            ' form's padding.
            Return CInt(core.controls.button.measurement_graphics.MeasureString(product_name.Text, product_name.Font, Integer.MaxValue, sf).Width + 1 + product_name.Margin.Horizontal + product_name.Padding.Horizontal + flow_panel.Padding.Horizontal + (Size - ClientSize).Width + Padding.Horizontal)
        End Using
    End Function
End Class
