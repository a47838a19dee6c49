Namespace controls
''' <summary>
''' The container of one settings page.
''' </summary>
Public Class panel_settings
    Inherits Panel
End Class
End Namespace
