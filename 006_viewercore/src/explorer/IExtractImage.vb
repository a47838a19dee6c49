' Declares Windows Shell COM interfaces that ask a shell handler for icons or thumbnail bitmaps,
' plus the bit-flag enums passed through them. Each interface is bound by its Guid and called
' through an IUnknown vtable, so its method order must match the native interface exactly.
' IExtractIcon returns raw HRESULTs, while calls on the other interfaces raise exceptions on
' failure HRESULTs. Images come back as IntPtr handles, not managed objects.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Text
Imports core.File

Namespace explorer

    <ComImport()>
    <ComVisible(False)>
    <Guid("000214eb-0000-0000-c000-000000000046")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IExtractIcon

        ''' <summary>
        ''' PreserveSig hands back the HRESULT as an Integer instead of throwing. The StringBuilder
        ''' is filled as ANSI text, so the caller sizes it to at least cchMax characters.
        ''' </summary>
        <PreserveSig()>
        Function GetIconLocation(uFlags As IExtractIconuFlags, <MarshalAs(UnmanagedType.LPStr)> <Out()> szIconFile As StringBuilder, cchMax As Integer, <Out()> ByRef piIndex As Integer, <Out()> ByRef pwFlags As IExtractIconpwFlags) As Integer

        <PreserveSig()>
        Function Extract(<MarshalAs(UnmanagedType.LPStr)> pszFile As String, nIconIndex As Integer, <Out()> ByRef phiconLarge As IntPtr, <Out()> ByRef phiconSmall As IntPtr, nIconSize As UInteger) As Integer

    End Interface

    ''' <summary>
    ''' Members are single bits, so callers combine them with Or.
    ''' </summary>
    <ComVisible(False)>
    <Flags()>
    Public Enum IExtractIconuFlags As UInteger
        GIL_ASYNC = &H20UI
        GIL_DEFAULTICON = &H40UI
        GIL_FORSHELL = &H2UI
        GIL_FORSHORTCUT = &H80UI
        GIL_OPENICON = &H1UI
        GIL_CHECKSHIELD = &H200UI
    End Enum

    <ComVisible(False)>
    <Flags()>
    Public Enum IExtractIconpwFlags As UInteger
        GIL_DONTCACHE = &H10UI
        GIL_NOTFILENAME = &H8UI
        GIL_PERCLASS = &H4UI
        GIL_PERINSTANCE = &H2UI
        GIL_SIMULATEDOC = &H1UI
        GIL_SHIELD = &H200UI
        GIL_FORCENOSHIELD = &H400UI
    End Enum

    <ComVisible(False)>
    <Flags()>
    Public Enum IExtractImageFlags As Integer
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

    <ComImport()>
    <ComVisible(False)>
    <Guid("BB2E617C-0920-11d1-9A0B-00C04FC2D6C1")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IExtractImage

        ''' <summary>
        ''' The caller sets pdwFlags and receives the thumbnail path and size. pdwPriority is ByRef
        ''' without Out, so it is marshaled both ways.
        ''' </summary>
        Sub GetLocation(<MarshalAs(UnmanagedType.LPWStr)> <Out()> pszPathBuffer As StringBuilder, cch As Integer, ByRef pdwPriority As Integer, <Out()> ByRef prgSize As iSIZE, dwRecClrDepth As Integer, <Out()> ByRef pdwFlags As IExtractImageFlags)

        Sub Extract(<Out()> ByRef phBmpThumbnail As IntPtr)

    End Interface

    <ComImport()>
    <ComVisible(False)>
    <Guid("B7D14566-0509-4CCE-A71F-0A554233BD9B")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IInitializeWithFile

        ''' <summary>
        ''' The shell protocol calls this once, before GetThumbnail, so the provider knows which
        ''' file to read.
        ''' </summary>
        Sub Initialize(<MarshalAs(UnmanagedType.LPWStr)> pszFilePath As String, grfMode As UInteger)

    End Interface

    <ComImport()>
    <ComVisible(False)>
    <Guid("E357FCCD-A995-4576-B01F-234630154E96")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IThumbnailProvider

        ''' <summary>
        ''' cx is the largest edge wanted, in pixels.
        ''' </summary>
        Sub GetThumbnail(cx As UInteger, <Out()> ByRef phbmp As IntPtr, <Out()> ByRef pdwAlpha As AlphaType)

    End Interface

End Namespace
