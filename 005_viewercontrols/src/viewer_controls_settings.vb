' Settings that hold five string collections for histories and selections, saved under the file
' name returned by file_name.
Imports System.Collections.Specialized
Imports core.mod_math
Imports core.settings
Imports viewer_core
Public Class viewer_controls_settings
    Inherits base
    ''' <summary>
    ''' Each collection is Nothing until it is loaded or assigned, so readers must check for
    ''' Nothing.
    ''' </summary>
    Public filter_history As StringCollection = Nothing
    Public search_history As StringCollection = Nothing
    Public property_selected_checks As StringCollection = Nothing
    Public property_filter_history As StringCollection = Nothing
    Public bitmap_view_selected_filters As StringCollection = Nothing
    Protected Overrides Function file_name() As String
        Return "vwr_controls.settings"
    End Function
End Class
