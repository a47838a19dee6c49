Imports System.Runtime.InteropServices

Namespace icon
    ''' <summary>
    ''' Reads the shell's icon for a file type from the system image list.
    ''' </summary>
    Public Module icon

        'http://www.codeproject.com/KB/cs/listviewfileicons.aspx
        Private Structure SHFILEINFO
            Dim hIcon As IntPtr
            Dim iIcon As Int32
            Dim dwAttributes As Int32 ' SFGAO_ flags  
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
        End Structure

        'sfgao_* = Attribute
        Private Const SHGFI_ICON As Integer = 256
        Private Const SHGFI_LARGEICON As Integer = 0
        Private Const SHGFI_SMALLICON As Integer = 1
        Private Const SHIL_EXTRALARGE As Integer = 2
        Private Const SHIL_JUMBO As Integer = 4
        Private Const SHGFI_USEFILEATTRIBUTES As Integer = 16
        Private Const SHGFI_SYSICONINDEX As Integer = 16384
        Private Const FILE_ATTRIBUTE_NORMAL As Integer = 128

        Private Declare Function SHGetSpecialFolderLocation Lib "shell32.dll" _
            (ByVal hwndOwner As Integer, ByVal nFolder As Integer, ByRef pidl As Integer) _
            As Integer
        Private Declare Function SHGetFileInfo Lib "shell32.dll" Alias "SHGetFileInfo" ( _
            ByVal pszPath As String, _
            ByVal dwFileAttributes As Integer, _
            ByRef psfi As SHFILEINFO, _
            ByVal cbFileInfo As Integer, _
            ByVal uFlags As Integer) As IntPtr

        Private Declare Function SHGetFileInfo Lib "shell32.dll" Alias "SHGetFileInfo" ( _
            ByVal pszPath As IntPtr, _
            ByVal dwFileAttributes As Integer, _
            ByRef psfi As SHFILEINFO, _
            ByVal cbFileInfo As Integer, _
            ByVal uFlags As Integer) As IntPtr

        Private Declare Function SHGetImageList Lib "shell32.dll" (ByVal iImageList As Int32, ByRef riid As GUID, ByRef ppv As IntPtr) As Int32

        Private Declare Function ImageList_GetIcon Lib "comctl32.dll" (ByVal hIML As IntPtr, ByVal i As Int32, ByVal flags As Int32) As Int32

        Private Declare Function DestroyIcon Lib "User32.dll" (ByVal hIcon As IntPtr) As Int32


        ''' <summary>
        ''' Only the extension of path matters. With SHGFI_USEFILEATTRIBUTES the shell does not open
        ''' the file, so it need not exist. Returns Nothing when no icon handle is obtained.
        ''' </summary>
        Public Function get_icon(ByVal path As String) As Drawing.Bitmap
            Dim bitmap As Drawing.Bitmap = Nothing
            Dim shfi As New SHFILEINFO
            '  I didn't test all the attributes so not sure exactly
            'which flags do what

            SHGetFileInfo(path, _
                                   FILE_ATTRIBUTE_NORMAL, _
                                   shfi, _
                                   Marshal.SizeOf(shfi), _
                                   SHGFI_USEFILEATTRIBUTES Or SHGFI_SYSICONINDEX)

            'all instances with same extension will have the same icon


            Dim iIcon As Integer = shfi.iIcon


            ' Get a reference to the system image list.  

            Const ILD_TRANSPARENT = &H1
            ' The interface ID through which SHGetImageList hands back the list. hIml is then used
            ' as the list handle.
            Dim guid As New GUID("46EB5926-582E-4017-9FDF-E8998DAA0950")
            Dim hIml As IntPtr


            ' SHIL_JUMBO asks for the 256 by 256 pixel system image list, and the index from
            ' SHGetFileInfo points into it.
            Dim Result As Int32 = SHGetImageList(SHIL_JUMBO, guid, hIml)
            ' Get the large icon 
            Result = ImageList_GetIcon(hIml, iIcon, ILD_TRANSPARENT)
            If hIml <> IntPtr.Zero Then Marshal.Release(hIml)
            ' Check if we got a valid icon handle  

            If Result <> 0 Then
                ' Creates an Icon from the provided handle and then converts it to Bitmap
                bitmap = System.Drawing.Icon.FromHandle(Result).ToBitmap()
                ' Destroy unmanaged icon handle (no longer needed since we've converted it to a managed Bitmap)  
                DestroyIcon(Result)
            End If

            ' Callers must handle Nothing.
            Return bitmap
        End Function

    End Module
End Namespace
