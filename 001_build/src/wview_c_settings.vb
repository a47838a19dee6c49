' Holds the viewer's persisted window size, location and state, the last file, and slide-show
' interval, loop and random options.
Imports core

Public Class wview_c_settings : Inherits settings.base
    Public window_normal_size As Size = Size.Empty
    Public window_normal_location As Point = Point.Empty

    Public window_state As Integer = FormWindowState.Normal
    Public last_file As String = Nothing
    Public slide_show_interval As Integer = 3000
    Public ss_loop As Boolean = False
    Public ss_random As Boolean = False
End Class
