' Declares, as managed interop definitions, the COM shell-extension contracts this code uses:
' thumbnail extraction, initialization with a file path, site attachment and icon extraction, plus
' the size struct and flag enums they marshal. The imported interfaces are IUnknown-based, so the
' order of their methods fixes the native vtable slots and must not change. The thumbnail handler
' elsewhere implements IExtractImage and IInitializeWithFile. In that handler, a size request
' flows in through GetLocation and a bitmap handle flows out through Extract.
Imports System.Drawing

<System.Runtime.InteropServices.ComVisible(False)>
<System.Runtime.InteropServices.ComImportAttribute()> _
 <System.Runtime.InteropServices.GuidAttribute("BB2E617C-0920-11d1-9A0B-00C04FC2D6C1")> _
 <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IExtractImage
    ''' <summary>
    ''' pszPathBuffer is a caller-owned wide-string buffer of cch characters. The handler reads
    ''' prgSize as the requested thumbnail size and overwrites it with the size of the bitmap it
    ''' actually built.
    ''' </summary>
    Sub GetLocation(<System.Runtime.InteropServices.Out(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> pszPathBuffer As System.Text.StringBuilder, _
     ByVal cch As Integer, ByRef pdwPriority As Integer, <System.Runtime.InteropServices.Out()> ByRef prgSize As iSIZE, ByVal dwRecClrDepth As Integer, <System.Runtime.InteropServices.Out()> ByRef pdwFlags As IExtractImageFlags)

    ''' <summary>
    ''' In the handler, the bitmap is built during GetLocation. If GetLocation was not called or
    ''' produced nothing, Extract leaves phBmpThumbnail unset.
    ''' </summary>
    Sub Extract(<System.Runtime.InteropServices.Out()> ByRef phBmpThumbnail As System.IntPtr)
End Interface

<System.Runtime.InteropServices.ComImport()>
<System.Runtime.InteropServices.ComVisible(False)>
<System.Runtime.InteropServices.Guid("B7D14566-0509-4CCE-A71F-0A554233BD9B")> _
 <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
Friend Interface IInitializeWithFile
    ''' <summary>
    ''' The path arrives as a wide string. The handler forwards it, with grfMode, to its
    ''' IPersistFile.Load.
    ''' </summary>
    Sub Initialize(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal pszFilePath As String, ByVal grfMode As UInteger)

End Interface
<System.Runtime.InteropServices.ComImport()>
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.InteropServices.Guid("FC4801A3-2BA9-11CF-A229-00AA003D7352"), _
 System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IObjectWithSite
    Sub SetSite(<System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IUnknown)> ByVal pUnkSite As [Object])

    Sub GetSite(ByRef riid As Guid, <System.Runtime.InteropServices.Out(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IUnknown)> ByRef ppvSite As [Object])

End Interface

<System.Runtime.InteropServices.ComVisible(False)>
Public Structure iSIZE
    Sub New(ByVal cx As Integer, ByVal cy As Integer)
        Me.cx = cx
        Me.cy = cy
    End Sub
    Public cx As Integer
    Public cy As Integer
    ''' <summary>
    ''' An unset iSIZE (0x0) converts to Size.Empty, which load_image_x replaces with the default
    ''' thumbnail size.
    ''' </summary>
    Public Function get_size() As Size
        Return New Size(cx, cy)
    End Function
    Public Overrides Function ToString() As String
        ' For cx = 96 and cy = 64 this returns "size = {96x64}".
        Return "size = {" & cx & "x" & cy & "}"
    End Function
End Structure

<System.Runtime.InteropServices.ComVisible(False), Flags> _
 Public Enum IExtractImageFlags
    Async = 1
    Cache = 2
    Aspect = 4
    Offline = 8
    Gleam = 16
    Screen = 32
    OriginalSize = 64
    NoStamp = 128
    NoBorder = 256
    Quality = 512
    refresh = 1024
End Enum
<System.Runtime.InteropServices.ComVisible(False)>
Public Enum AlphaType As UInteger
    WTSAT_UNKNOWN = &H0
    WTSAT_RGB = &H1
    WTSAT_ARGB = &H2
End Enum

<System.Runtime.InteropServices.ComImport()>
<System.Runtime.InteropServices.ComVisible(False)>
<System.Runtime.InteropServices.Guid("000214eb-0000-0000-c000-000000000046")>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IExtractIcon
    ''' <summary>
    ''' PreserveSig returns the HRESULT as the Integer result instead of turning failures into
    ''' exceptions.
    ''' </summary>
    <System.Runtime.InteropServices.PreserveSig()> _
    Function GetIconLocation(uFlags As IExtractIconuFlags, <System.Runtime.InteropServices.Out()> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> szIconFile As System.Text.StringBuilder, cchMax As Integer, <System.Runtime.InteropServices.Out()> ByRef piIndex As Integer, <System.Runtime.InteropServices.Out()> ByRef pwFlags As IExtractIconpwFlags) As Integer
    <System.Runtime.InteropServices.PreserveSig()> _
    Function Extract(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> pszFile As String, nIconIndex As Integer, <System.Runtime.InteropServices.Out()> ByRef phiconLarge As IntPtr, <System.Runtime.InteropServices.Out()> ByRef phiconSmall As IntPtr, nIconSize As UInteger) As Integer
End Interface

<System.Runtime.InteropServices.ComVisible(False), Flags()> _
Public Enum IExtractIconpwFlags As UInteger
    GIL_DONTCACHE = &H10
    GIL_NOTFILENAME = &H8
    GIL_PERCLASS = &H4
    GIL_PERINSTANCE = &H2
    GIL_SIMULATEDOC = &H1
    GIL_SHIELD = &H200
    GIL_FORCENOSHIELD = &H400
End Enum

<System.Runtime.InteropServices.ComVisible(False), Flags()> _
Public Enum IExtractIconuFlags As UInteger
    GIL_ASYNC = &H20
    GIL_DEFAULTICON = &H40
    GIL_FORSHELL = &H2
    GIL_FORSHORTCUT = &H80
    GIL_OPENICON = &H1
    GIL_CHECKSHIELD = &H200
End Enum
