' Tests whether a DLL already loaded into this process exports a named function, by getting its
' module handle and then the export's address; GetModuleHandle does not load the DLL.
Namespace extensions
Public Module _win_api
    Private Declare Auto Function GetModuleHandle Lib "kernel32.dll" (ByVal lpModuleName As String) As IntPtr
    Private Declare Function GetProcAddress Lib "kernel32" (ByVal hModule As IntPtr, ByVal procName As String) As IntPtr

    Public Function is_api_present(ByVal dll_name As String, ByVal function_name As String) As Boolean
        Return GetProcAddress(GetModuleHandle(dll_name), function_name) <> IntPtr.Zero
    End Function
End Module
End Namespace
