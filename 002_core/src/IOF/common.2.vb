' Holds the shared constants and kernel32 imports that the rest of the common module builds on.
' Attribute lookups call GetFileAttributesEx first and fall back to FindFirstFile when it fails.
' Listings walk FindFirstFile and then FindNextFile, and must end with FindClose on the same
' handle.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

Namespace IOF
Partial Public Module common
    Private Const MAX_PATH As Integer = 260, MAX_DIRECTORY_PATH As Integer = 248

    Private Const MaxLongPath As Integer = 32000
    Private Const LongPathPrefix As String = "\\?\"
    Private Const UNCPathPrefix As String = "\\"
    ''' <summary>
    ''' Inserted at index 2 of a UNC path, so "\\srv\a" becomes "\\?\UNC\srv\a"; removing six
    ''' characters at index 2 turns it back into the plain UNC path.
    ''' </summary>
    Private Const UNCLongPathPrefixToInsert As String = "?\UNC\"
    Private Const UNCLongPathPrefix As String = "\\?\UNC\"
    ''' <summary>
    ''' FILE_TIME.to_date adds this tick offset to the local file-time count to get DateTime ticks;
    ''' both count in 100-nanosecond units.
    ''' </summary>
    Private Const w32file_epoch As Long = 504911232000000000L

#Region " Interop Файл "

    <DllImport("kernel32.dll", EntryPoint:="FileTimeToLocalFileTime", CallingConvention:=CallingConvention.StdCall, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
    Private Function FileTimeToLocalFileTime(ByRef lpFileTime As FILE_TIME, ByRef lpLocalFileTime As FILE_TIME) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetFileAttributesEx", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
    Private Function GetFileAttributesEx(ByVal fileName As String, ByVal file_info_level As Integer,
                                                   ByRef info As WIN32_FILE_ATTRIBUTE_DATA) As Boolean
    End Function

    ''' <summary>
    ''' Returns -1 on failure, which the callers test for; any other handle must be passed to
    ''' find_close.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="FindFirstFile", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
    Private Function find_first_file(ByVal fileName As String, ByRef findFileData As WIN32_FIND_DATA) As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="FindNextFile", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
    Private Function find_next_file(ByVal hFindFile As IntPtr, ByRef findFileData As WIN32_FIND_DATA) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="FindClose", CallingConvention:=CallingConvention.StdCall, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
    Private Function find_close(ByVal hFindFile As IntPtr) As Boolean
    End Function

#End Region

End Module
End Namespace
