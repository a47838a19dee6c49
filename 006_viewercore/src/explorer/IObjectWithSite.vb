' Declares the COM IObjectWithSite interface, which lets a handler receive its host site as an
' IUnknown or return it on request.
Imports System.Runtime.InteropServices

Namespace explorer
    <ComImport()>
    <ComVisible(False)>
    <Guid("FC4801A3-2BA9-11CF-A229-00AA003D7352")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IObjectWithSite

        Sub SetSite(<[In](), MarshalAs(UnmanagedType.IUnknown)> pUnkSite As Object)

        Sub GetSite(ByRef riid As Guid, <MarshalAs(UnmanagedType.IUnknown)> <Out()> ByRef ppvSite As Object)

    End Interface
End Namespace
