''' <summary>
''' Things every part takes from core: the text resources, the system checks and the user32 /
''' shell32 / kernel32 window helpers.
''' </summary>
Public Module globals

#Region "resources"
    ''' <summary>
    ''' Strings and images of the user's UI culture; a missing text gives back its key.
    ''' </summary>
    Public resources As New resources_manager(Globalization.CultureInfo.CurrentUICulture)

    Public Function localize(ByVal key As String) As String
        Return resources.get_text(key)
    End Function

    ''' <summary>
    ''' The control and every child take the text stored under their Name; controls without one keep
    ''' their designer text.
    ''' </summary>
    Public Sub localize(ByVal ctl As Control)
        Dim text As String = Nothing
        If resources.try_text(ctl.Name, text) Then ctl.Text = text
        For Each child As Control In ctl.Controls
            localize(child)
        Next
    End Sub
#End Region

#Region "system"
    Public Enum windows_version
        unknown
        XP
        Vista
        W7
        W8
        W8_1
        W10
    End Enum

    ''' <summary>
    ''' The Windows version the program runs on; any other system gives unknown.
    ''' </summary>
    Public ReadOnly Property os_type As windows_version
        Get
            Dim os As OperatingSystem = Environment.OSVersion
            If os.Platform <> PlatformID.Win32NT Then Return windows_version.unknown
            Dim v As Version = os.Version
            If v.Major >= 10 Then Return windows_version.W10
            If v.Major = 6 Then
                Select Case v.Minor
                    Case 0 : Return windows_version.Vista
                    Case 1 : Return windows_version.W7
                    Case 2 : Return windows_version.W8
                    Case Else : Return windows_version.W8_1
                End Select
            End If
            If v.Major = 5 Then Return windows_version.XP
            Return windows_version.unknown
        End Get
    End Property

    ''' <summary>
    ''' True when the current user is an administrator (root on unix systems).
    ''' </summary>
    Public ReadOnly Property has_admin_rights As Boolean
        Get
            Using id As Security.Principal.WindowsIdentity = Security.Principal.WindowsIdentity.GetCurrent()
                Return New Security.Principal.WindowsPrincipal(id).IsInRole(Security.Principal.WindowsBuiltInRole.Administrator)
            End Using
        End Get
    End Property

    ''' <summary>
    ''' A 64-bit process.
    ''' </summary>
    Public ReadOnly Property memory_mode_x64 As Boolean
        Get
            Return Environment.Is64BitProcess
        End Get
    End Property

    ''' <summary>
    ''' True once the process uses more than half of the memory it can have: the physical memory, and
    ''' for a 32-bit process at most its 2 GB address space.
    ''' </summary>
    Public Function half_memory_fill() As Boolean
        Dim limit As ULong = New Microsoft.VisualBasic.Devices.ComputerInfo().TotalPhysicalMemory
        If Not memory_mode_x64 Then limit = Math.Min(limit, 2147483648UL)
        Return CULng(Process.GetCurrentProcess.PrivateMemorySize64) > limit \ 2UL
    End Function
#End Region

#Region "display"
    <Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="SetThreadExecutionState")>
    Private Function SetThreadExecutionState(ByVal flags As UInteger) As UInteger
    End Function
    Private Const ES_CONTINUOUS As UInteger = &H80000000UI, ES_DISPLAY_REQUIRED As UInteger = &H2UI

    ''' <summary>
    ''' Keeps the display on (no screen saver or power off) until display_required_off.
    ''' </summary>
    Public Sub display_required_on()
        SetThreadExecutionState(ES_CONTINUOUS Or ES_DISPLAY_REQUIRED)
    End Sub
    Public Sub display_required_off()
        SetThreadExecutionState(ES_CONTINUOUS)
    End Sub
#End Region

#Region "windows"
    Public Const WM_ERASEBKGND As Integer = &H14
    Public Const WM_WINDOWPOSCHANGING As Integer = &H46
    Public Const WM_WINDOWPOSCHANGED As Integer = &H47

    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=Runtime.InteropServices.CharSet.Auto)>
    Public Function send_message(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wparam As IntPtr, ByVal lparam As IntPtr) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="PostMessage", CharSet:=Runtime.InteropServices.CharSet.Auto)>
    Public Function post_message(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wparam As IntPtr, ByVal lparam As IntPtr) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="FindWindowEx", CharSet:=Runtime.InteropServices.CharSet.Auto)>
    Public Function find_window(ByVal parent As IntPtr, ByVal child_after As IntPtr, ByVal class_name As String, ByVal window_name As String) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetForegroundWindow")>
    Public Function set_foreground_window(ByVal hwnd As IntPtr) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="GetDesktopWindow")>
    Private Function GetDesktopWindow() As IntPtr
    End Function
    Public ReadOnly Property desktop_window As IntPtr
        Get
            Return GetDesktopWindow()
        End Get
    End Property

    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="GetAncestor")>
    Private Function GetAncestor(ByVal hwnd As IntPtr, ByVal flags As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' The top-level window holding hwnd (GA_ROOT).
    ''' </summary>
    Public Function get_top_parent(ByVal hwnd As IntPtr) As IntPtr
        Return GetAncestor(hwnd, 2)
    End Function

    <Flags()>
    Public Enum set_window_pos_flags As UInteger
        SWP_NOSIZE = &H1
        SWP_NOMOVE = &H2
        SWP_NOZORDER = &H4
        SWP_NOREDRAW = &H8
        SWP_NOACTIVATE = &H10
        SWP_NOCOPYBITS = &H100
        SWP_NOOWNERZORDER = &H200
        SWP_NOSENDCHANGING = &H400
        IgnoreResize = SWP_NOSIZE
        IgnoreZOrder = SWP_NOZORDER
        DoNotRedraw = SWP_NOREDRAW
        DoNotActivate = SWP_NOACTIVATE
        FrameChanged = &H20
        DoNotCopyBits = SWP_NOCOPYBITS
        DoNotChangeOwnerZOrder = SWP_NOOWNERZORDER
        DoNotSendChangingEvent = SWP_NOSENDCHANGING
        DeferErase = &H2000
        AsynchronousWindowPosition = &H4000
    End Enum

    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetWindowPos")>
    Public Function set_window_pos(ByVal hwnd As IntPtr, ByVal insert_after As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal flags As set_window_pos_flags) As Boolean
    End Function

    Public Enum window_long_flags As Integer
        GWL_WNDPROC = -4
        GWL_STYLE = -16
    End Enum

    <Flags()>
    Public Enum window_styles As UInteger
        WS_MAXIMIZEBOX = &H10000UI
        WS_SIZEFRAME = &H40000UI
        WS_CAPTION = &HC00000UI
        WS_MAXIMIZE = &H1000000UI
        WS_CLIPCHILDREN = &H2000000UI
        WS_VISIBLE = &H10000000UI
        WS_POPUPWINDOW = &H80880000UI
    End Enum

    <Flags()>
    Public Enum window_styles_ex As UInteger
        WS_EX_TOPMOST = &H8UI
    End Enum

    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="GetWindowLong", CharSet:=Runtime.InteropServices.CharSet.Auto)>
    Private Function GetWindowLong(ByVal hwnd As IntPtr, ByVal index As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetWindowLong", CharSet:=Runtime.InteropServices.CharSet.Auto)>
    Private Function SetWindowLong(ByVal hwnd As IntPtr, ByVal index As Integer, ByVal value As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetWindowLongPtr", CharSet:=Runtime.InteropServices.CharSet.Auto)>
    Private Function SetWindowLongPtr(ByVal hwnd As IntPtr, ByVal index As Integer, ByVal value As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Writes a window value and returns the previous one; a 64-bit process needs the pointer-sized
    ''' SetWindowLongPtr for pointers such as GWL_WNDPROC.
    ''' </summary>
    Public Function set_window_long(ByVal hwnd As IntPtr, ByVal index As window_long_flags, ByVal value As IntPtr) As IntPtr
        If IntPtr.Size = 8 Then Return SetWindowLongPtr(hwnd, index, value)
        Return New IntPtr(SetWindowLong(hwnd, index, value.ToInt32))
    End Function

    Public Function get_window_style(ByVal hwnd As IntPtr, ByVal index As window_long_flags) As window_styles
        Return CType(BitConverter.ToUInt32(BitConverter.GetBytes(GetWindowLong(hwnd, index)), 0), window_styles)
    End Function

    Public Sub set_window_style(ByVal hwnd As IntPtr, ByVal index As window_long_flags, ByVal style As window_styles)
        SetWindowLong(hwnd, index, BitConverter.ToInt32(BitConverter.GetBytes(CUInt(style)), 0))
    End Sub

    Public Enum show_window_commands As Integer
        Maximize = 3
    End Enum

    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="ShowWindow")>
    Public Function show_window(ByVal hwnd As IntPtr, ByVal command As show_window_commands) As Boolean
    End Function

    Public Enum SPI As UInteger
        SPI_GETMENUSHOWDELAY = &H6A
    End Enum
    <Flags()>
    Public Enum SPIF As UInteger
        None = 0
    End Enum

    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SystemParametersInfo", CharSet:=Runtime.InteropServices.CharSet.Auto)>
    Public Function system_parameters_info(ByVal action As SPI, ByVal param As UInteger, ByRef value As Integer, ByVal win_ini As SPIF) As Boolean
    End Function
#End Region

#Region "shell"
    Public Enum show_commands As Integer
        SW_SHOWDEFAULT = 10
    End Enum

    ''' <summary>
    ''' Returns a value above 32 on success.
    ''' </summary>
    <Runtime.InteropServices.DllImport("shell32.dll", EntryPoint:="ShellExecute", CharSet:=Runtime.InteropServices.CharSet.Auto)>
    Public Function shell_execute(ByVal hwnd As IntPtr, ByVal operation As String, ByVal file As String, ByVal parameters As String, ByVal directory As String, ByVal show As show_commands) As IntPtr
    End Function

    ''' <summary>
    ''' Opens the address in the user's browser.
    ''' </summary>
    Public Function open_http(ByVal url As String) As Boolean
        Return shell_execute(desktop_window, "open", url, Nothing, Nothing, show_commands.SW_SHOWDEFAULT).ToInt64 > 32
    End Function
#End Region

#Region "error report"
    ''' <summary>
    ''' Writes the report (title, exception and the name=value pairs) as a text file into the
    ''' error_reports folder beside the settings files and returns its path; Nothing when it cannot
    ''' be written.
    ''' </summary>
    Public Function send_exception_report(ByVal ex As Exception, ByVal title As String, ByVal info As Specialized.NameValueCollection) As String
        Dim text As New Text.StringBuilder
        text.AppendLine(title)
        If info IsNot Nothing Then
            For Each key As String In info.AllKeys
                text.AppendLine(key & "=" & info(key))
            Next
        End If
        If ex IsNot Nothing Then text.AppendLine(ex.ToString)
        Try
            Dim folder As String = extensions._string.with_slash(IOF.common.path.get_parent(Application.UserAppDataPath)) & "error_reports"
            System.IO.Directory.CreateDirectory(folder)
            Dim file_name As String = extensions._string.with_slash(folder) & Now.ToString("yyyyMMdd_HHmmss_fff") & ".txt"
            System.IO.File.WriteAllText(file_name, text.ToString)
            Return file_name
        Catch e As Exception
            Return Nothing
        End Try
    End Function
#End Region

End Module
