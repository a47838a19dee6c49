' Declares the standard COM class factory interface, through which an out-of-process server
' creates objects and can be kept loaded.
Imports System.Runtime.InteropServices

Namespace exe_server

    <ComImport> _
    <ComVisible(False)> _
    <Guid("00000001-0000-0000-C000-000000000046")> _
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IClassFactory

        ''' <summary>
        ''' PreserveSig returns the raw HRESULT instead of turning failures into exceptions.
        ''' </summary>
        <PreserveSig()> _
        Function CreateInstance(pUnkOuter As IntPtr, ByRef riid As Guid, <Out()> ByRef ppvObject As IntPtr) As Integer

        <PreserveSig()> _
        Function LockServer(fLock As Boolean) As Integer

    End Interface

End Namespace
