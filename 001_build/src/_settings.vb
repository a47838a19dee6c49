' Settings dialog for the slide show: a trackbar picks the interval from a fixed table of
' millisecond steps, and two check boxes toggle loop and random playback. Each change is written
' straight into app.wview_c_app.settings. On Load the stored interval is mapped to a trackbar
' position, and the scroll handler runs once to fill the label. Layout is suspended while the user
' drags the window edge.
Imports VB = Microsoft.VisualBasic
Public Class _settings
    Inherits core.extensions.form_dpi_aware_per_monitor

#Region "Constructor"
    Private Sub close_Click(sender As Object, e As EventArgs) Handles close.Click
        MyBase.Close()
    End Sub

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        core.extensions._form.prepare_form(Me, Nothing, Nothing, FormWindowState.Normal)
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Caches the result in a Static local, so the file check runs once per process: image.ico next
    ''' to the executable, or else the executable path with ",0" (its first embedded icon).
    ''' </summary>
    Private Shared Function get_image_icon_file() As String
        Static get_image_icon_file_result As String = Nothing
        If String.IsNullOrEmpty(get_image_icon_file_result) Then
            Dim file As String = core.extensions._string.with_slash(Application.StartupPath) + "image.ico"
            If core.IOF.common.file.exists(file) Then
                get_image_icon_file_result = file
            Else
                get_image_icon_file_result = Application.ExecutablePath + ",0"
            End If
        End If
        Return get_image_icon_file_result
    End Function

    Private Sub _settings_Load(sender As Object, e As EventArgs) Handles Me.Load
        core.globals.localize(Me)

        With slide_show_timeout
            .Minimum = 0
            .Maximum = slide_show_time_ms_values.Length - 1

            ' Picks the first step at or above the stored interval; 6000 lands on index 8 (7500).
            ' A value above 600000 matches nothing, and the trackbar keeps its previous Value.
            For i = 0 To slide_show_time_ms_values.Length - 1
                If app.wview_c_app.settings.slide_show_interval <= slide_show_time_ms_values(i) Then
                    .Value = i
                    Exit For
                End If
            Next
        End With
        ' The handle exists by now, so this shows the label and writes the snapped value back: a
        ' stored 6000 becomes 7500.
        slide_show_timeout_Scroll(Nothing, Nothing)

        slide_show_loop.checked = app.wview_c_app.settings.ss_loop
        slide_show_random.checked = app.wview_c_app.settings.ss_random

        ' These lambdas run alongside the Handles-based handler for check_change below.
        AddHandler slide_show_loop.check_change, Sub() app.wview_c_app.settings.ss_loop = slide_show_loop.checked
        AddHandler slide_show_random.check_change, Sub() app.wview_c_app.settings.ss_random = slide_show_random.checked

        Font = New Font(SystemFonts.DefaultFont.FontFamily, 10)
        Me.scale_font_dpi()

        core.extensions._form.prepare_form(Me, Nothing, Nothing, FormWindowState.Normal)

    End Sub

    Private Function get_ext_from_list(ByVal entry As String) As String
        Return core.extensions._string.crop_from_brackets(entry, "[.", "]")
    End Function

    Private Sub _settings_Closed(sender As Object, e As EventArgs) Handles Me.Closed

    End Sub

    Private Sub _settings_ResizeBegin(sender As Object, e As EventArgs) Handles Me.ResizeBegin
        ' Deferring layout during a drag resize lets ResumeLayout lay out once when resizing ends.
        SuspendLayout()

    End Sub

    Private Sub _settings_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        ResumeLayout()

    End Sub

    Private Sub _core1_Load(sender As Object, e As EventArgs) Handles _core1.Load

    End Sub

    ''' <summary>
    ''' The trackbar Value indexes this table. Maximum is derived from its length, so added steps
    ''' widen the range.
    ''' </summary>
    Dim slide_show_time_ms_values() As Integer = {100, 250, 500, 1000, 2000, 3000, 4000, 5000, 7500, 10000, 15000, _
                                                 20000, 30000, 60000, 120000, 180000, 300000, 600000}

    Private Sub slide_show_timeout_Scroll(sender As Object, e As EventArgs) Handles slide_show_timeout.Scroll, slide_show_timeout.ValueChanged
        ' The designer's Value (seconds, 3..30) fires ValueChanged before Load and must not overwrite the stored interval.
        If Not IsHandleCreated Then Return
        Dim v As Integer = slide_show_time_ms_values(slide_show_timeout.Value)
        Dim t As Double = v / 1000R
        ' Steps of a minute or more are shown in minutes (120000 gives 2); shorter ones are shown
        ' in seconds (7500 gives 7.5).
        If v >= 60000 Then
            slide_show_timeout_label.Text = String.Format(core.globals.resources.get_text("slide_show_interval_label_min"), v / 60000R)
        Else
            slide_show_timeout_label.Text = String.Format(core.globals.resources.get_text("slide_show_interval_label_sec"), v / 1000R)
        End If

        app.wview_c_app.settings.slide_show_interval = v
    End Sub

    ''' <summary>
    ''' Random order can only be changed while looping is on.
    ''' </summary>
    Private Sub slide_show_loop_check_change(sender As Object, e As EventArgs) Handles slide_show_loop.check_change
        slide_show_random.Enabled = slide_show_loop.checked
    End Sub

#End Region

End Class
