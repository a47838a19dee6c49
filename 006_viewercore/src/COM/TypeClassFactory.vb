' Acts as the COM class factory for one managed type. CreateInstance builds a new object on each
' request and returns its IDispatch or IUnknown pointer. LockServer feeds the exe_server lock
' count, which decides when the server's message loop ends.
Imports System.Runtime.InteropServices

Namespace COM
''' <summary>
''' Creates instances of t through its parameterless constructor and returns the requested interface pointer.
''' </summary>
<ComVisible(False)> Public Class TypeClassFactory(Of t)
    Implements exe_server.IClassFactory

    Public Const IID_IClassFactory As String = "00000001-0000-0000-C000-000000000046"
    Public Const IID_IDispatch As String = "00020400-0000-0000-C000-000000000046"
    Public Const IID_IUnknown As String = "00000000-0000-0000-C000-000000000046"

    Const CLASS_E_NOAGGREGATION As Integer = &H80040110
    Const E_NOINTERFACE As Integer = &H80004002

#Region " IClassFactory "

    ''' <summary>
    ''' Aggregation is refused. Only the class GUID, IDispatch and IUnknown are accepted, and any
    ''' other IID raises E_NOINTERFACE as an exception.
    ''' </summary>
    Public Function CreateInstance(ByVal pUnkOuter As IntPtr, ByRef riid As Guid, ByRef ppvObject As IntPtr) As Integer Implements exe_server.IClassFactory.CreateInstance

        ppvObject = IntPtr.Zero

        If pUnkOuter <> IntPtr.Zero Then Marshal.ThrowExceptionForHR(CLASS_E_NOAGGREGATION)

        Dim class_type As Type = GetType(t)

        If (riid = class_type.GUID) OrElse (riid = New Guid(IID_IDispatch)) OrElse (riid = New Guid(IID_IUnknown)) Then

            Dim obj = Activator.CreateInstance(class_type)
            ppvObject = Marshal.GetIUnknownForObject(obj)
            ' For the class GUID or IDispatch the caller receives an IDispatch pointer. The
            ' IUnknown reference is released once QueryInterface has added its own reference.
            If riid <> New Guid(IID_IUnknown) Then
                Dim punk As IntPtr = ppvObject
                Dim hr As Integer = Marshal.QueryInterface(punk, New Guid(IID_IDispatch), ppvObject)
                Marshal.Release(punk)
                If hr <> 0 Then Marshal.ThrowExceptionForHR(hr)
            End If

        Else

            Marshal.ThrowExceptionForHR(E_NOINTERFACE)

        End If

        Return 0

    End Function

    Public Function LockServer(ByVal fLock As Boolean) As Integer Implements exe_server.IClassFactory.LockServer

        ' Locks are counted only when close_by_client is True; otherwise the call returns 0 and
        ' changes nothing.
        Return If(exe_server.main.close_by_client, If(fLock, exe_server.main.lock(), exe_server.main.unlock()), 0)

    End Function

#End Region

End Class
End Namespace
