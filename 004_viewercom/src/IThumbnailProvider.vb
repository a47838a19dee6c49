' Imports the shell thumbnail COM interface, whose one method returns a bitmap handle and its
' alpha kind for a requested size.
Imports System.Runtime.InteropServices


<ComImportAttribute(),
 InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown),
 GuidAttribute("E357FCCD-A995-4576-B01F-234630154E96"),
 ComVisibleAttribute(False)>
 Friend Interface IThumbnailProvider

    Sub GetThumbnail(ByVal cx As UInt32, <Out()> ByRef phbmp As IntPtr, <Out()> ByRef pdwAlpha As AlphaType)

End Interface
