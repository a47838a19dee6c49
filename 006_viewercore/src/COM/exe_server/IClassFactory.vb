' Declares the standard COM class-factory interface for calling it from .NET. PreserveSig makes
' both methods return the raw HRESULT integer, so a failure comes back as a value and is not
' thrown as an exception.
Imports System.Runtime.InteropServices
Namespace COM.exe_server
<ComImport(), _
ComVisible(False), _
Guid("00000001-0000-0000-C000-000000000046"), _
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IClassFactory
    <PreserveSig()> _
    Function CreateInstance(ByVal pUnkOuter As IntPtr, _
     ByRef riid As Guid, _
     <Out()> ByRef ppvObject As IntPtr) As Integer

    <PreserveSig()> _
    Function LockServer(ByVal fLock As Boolean) As Integer
End Interface
End Namespace
