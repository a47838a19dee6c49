''' <summary>
''' Holds viewer option fields with their starting values, and names the file that
''' core.settings.base asks for through the file_name override.
''' </summary>
Public Class viewer_core_settings
    Inherits core.settings.base
    Protected Overrides Function file_name() As String
        Return "vwr_core.settings"
    End Function

    ''' <summary>
    ''' Reference fields stay Nothing until a value is set, so readers must handle Nothing.
    ''' </summary>
    Public queue_showd_extensions As System.Collections.Specialized.StringCollection = Nothing

    Public files_sort_direction As SByte = 1
    Public files_sort_criteria As String = "name"

    Public plug_in_block As System.Collections.Specialized.StringCollection = Nothing

    Public recycle_bin As String = Nothing

    Public bookmarks As String = Nothing

    Public plug_in_priority As Boolean = False

    Public make_cached_thumbnails As Boolean = False

    Public Enum grouping_mode
        unique = 0
        with_files_names = 1
    End Enum
    ''' <summary>
    ''' Kept as Integer rather than grouping_mode, so the default 0 matches grouping_mode.unique and
    ''' 1 matches with_files_names; convert before comparing with the enum.
    ''' </summary>
    Public grouping As Integer = 0

    Public type_image_overlay As Boolean = False
    ''' <summary>
    ''' Unlike the type overlay, the info overlay starts enabled.
    ''' </summary>
    Public info_image_overlay As Boolean = True
End Class
