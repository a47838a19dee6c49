' Hosts COM class factories in an out-of-process server and keeps it alive with a Win32 message
' loop. Factories are first stored by GUID string. run then registers them all suspended, resumes
' them together, pumps messages until WM_QUIT arrives, and revokes every registration. The loop
' thread's ID, the lock count and the cookie array are module state shared by these steps: quit
' posts WM_QUIT to the recorded thread, and unlock calls quit when the count reaches zero.
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace COM.exe_server
<ComVisible(False)> Public Module main
#Region " constants "
    ''' <summary>
    ''' String forms of interface IDs; each is parsed into the matching ReadOnly Guid field further
    ''' down.
    ''' </summary>
    Public Const GUID_IPreviewHandler = "8895b1c6-b41f-4c1c-a562-0d564250836f"
    Public Const GUID_IThumbnailProvider = "e357fccd-a995-4576-b01f-234630154e96"
    Public Const GUID_IInitializeWithFile = "b7d14566-0509-4cce-a71f-0a554233bd9b"
    Public Const GUID_IInitializeWithStream = "b824b49d-22ac-4161-ac8a-9916e8fa3f7f"
    Public Const GUID_IInitializeWithItem = "7f73be3f-fb79-493c-a6c7-7ee14e245841"
    Public Const GUID_IMarshal = "00000003-0000-0000-C000-000000000046"
    Public Const GUID_IUnknown = "00000000-0000-0000-C000-000000000046"
    Public Const GUID_IObjectWithSite = "fc4801a3-2ba9-11cf-a229-00aa003d7352"

#End Region

#Region " Singleton-like class initialization "
    Private _sync_root As New Object

    Private _running As Boolean = False
    Public ReadOnly Property running As Boolean
        Get
            Return _running
        End Get
    End Property

#End Region

#Region " COM server "

    ''' <summary>
    ''' Keyed by the GUID string given to register_localserver_factory; registering the same key
    ''' again replaces the earlier factory.
    ''' </summary>
    Private _factories As New Dictionary(Of String, IClassFactory)
    Private _main_thread_id As IntPtr = IntPtr.Zero
    Private _locks As Integer = 0
    ''' <summary>
    ''' One cookie per CoRegisterClassObject call, in call order. A slot stays 0 if its registration
    ''' failed, and revoke_registrations skips zeros.
    ''' </summary>
    Private _cookie_objects() As UInt32 = {}
    Private _gcTimer As Threading.Timer


    Private Sub GarbageCollect(ByVal stateInfo As Object)

        GC.Collect()

    End Sub

    ''' <summary>
    ''' The array grows by one slot before the call, so the cookie lands in the new last element.
    ''' SUSPENDED keeps the class hidden from clients until CoResumeClassObjects; MULTIPLEUSE lets
    ''' one registration serve many activations. A nonzero HRESULT becomes an ApplicationException
    ''' showing the code in hex.
    ''' </summary>
    Friend Sub register_localserver_class_factory(ByVal class_id As String, ByVal class_factory As IClassFactory)

        Dim uuid_class_id As New Guid(class_id)
        Dim ln As Integer = _cookie_objects.Length
        ReDim Preserve _cookie_objects(ln)

        Dim result As Integer = CoRegisterClassObject(uuid_class_id, class_factory, CLSCTX.LOCAL_SERVER, _
                                                      REGCLS.SUSPENDED Or REGCLS.MULTIPLEUSE, _
                                                      _cookie_objects(ln))
        If (result <> 0) Then

            Throw New ApplicationException("CoRegisterClassObject failed w/err 0x" + result.ToString("X"))

        End If

    End Sub

    ''' <summary>
    ''' Uses INPROC_SERVER and omits SUSPENDED, so the factory is live as soon as the call succeeds
    ''' and needs no resume.
    ''' </summary>
    Friend Sub register_inprocserver_class_factory(ByVal class_id As String, ByVal class_factory As IClassFactory)

        Dim uuid_class_id As New Guid(class_id)
        Dim ln As Integer = _cookie_objects.Length
        ReDim Preserve _cookie_objects(ln)

        Dim result As Integer = CoRegisterClassObject(uuid_class_id, class_factory, CLSCTX.INPROC_SERVER, _
                                                      REGCLS.MULTIPLEUSE, _cookie_objects(ln))
        log("CoRegisterClassObject ...  = " & result)

        If (result <> 0) Then

            Throw New ApplicationException("CoRegisterClassObject failed w/err 0x" + result.ToString("X"))

        End If

    End Sub

    ''' <summary>
    ''' Only stores the factory; nothing reaches COM until run calls prepare_loop.
    ''' </summary>
    Public Sub register_localserver_factory(ByVal GUID As String, ByVal class_factory As IClassFactory)

        _factories(GUID) = class_factory

    End Sub

    ''' <summary>
    ''' If any registration throws, the ones made earlier are revoked and the exception is rethrown.
    ''' For example, with three factories, a failure on the second revokes the first, and the third
    ''' is never registered.
    ''' </summary>
    Friend Sub prepare_loop()

        Try

            For Each kvp In _factories

                register_localserver_class_factory(kvp.Key, kvp.Value)

            Next kvp

        Catch

            ' Withdraw the registrations made before the failure.
            revoke_registrations()
            Throw

        End Try

        ' When nothing was registered, no thread ID is recorded and no timer starts.
        If _cookie_objects.Count > 0 Then

            Dim result As Integer = CoResumeClassObjects()
            log("CoResumeClassObjects ...  = " & result)

            If result <> 0 Then

                revoke_registrations()

                Throw New ApplicationException("CoResumeClassObjects failed w/err 0x" + result.ToString("X"))

            End If

            ' message_loop runs on this same thread after this method returns, so quit can post
            ' WM_QUIT to this ID.
            _main_thread_id = GetCurrentThreadId()
            _locks = 0

            ' Collects first after 50,000 ms and then every 50,000 ms, until post_message_loop
            ' disposes the timer.
            _gcTimer = New Threading.Timer(AddressOf GarbageCollect, Nothing, 50000, 50000)

        End If

    End Sub

    Friend Sub message_loop()

        Dim current_msg As MSG
        ' GetMessage returns False on retrieving WM_QUIT, which ends the loop; every other message
        ' is translated and dispatched.
        While GetMessage(current_msg, IntPtr.Zero, 0, 0)

            TranslateMessage(current_msg)
            DispatchMessage(current_msg)

        End While

    End Sub

    Private Sub revoke_registrations()

        For Each cookie As UInt32 In _cookie_objects

            If cookie <> 0 Then CoRevokeClassObject(cookie)

        Next cookie

    End Sub

    ''' <summary>
    ''' Revokes the class objects before disposing the timer, then waits one second before
    ''' returning.
    ''' </summary>
    Friend Sub post_message_loop()

        revoke_registrations()

        If _gcTimer IsNot Nothing Then _gcTimer.Dispose()

        Thread.Sleep(1000)

    End Sub

    ''' <summary>
    ''' A call made while a run is in progress returns at once. With no factories, it clears the
    ''' flag and throws. Finally resets _running even when preparation or the loop throws, so run
    ''' can be called again.
    ''' </summary>
    Public Sub run()

        SyncLock _sync_root

            If _running Then

                Return

            Else

                _running = True

            End If

        End SyncLock

        If _factories.Count = 0 Then
            _running = False
            Throw New Exception("Не заданы классы хостится")
        End If

        Try

            prepare_loop()
            log("Запущен сервер COM объектво")
            message_loop()
            log("Сервер COM остановлен")
            post_message_loop()

        Finally

            _running = False

        End Try

    End Sub

    Public Function lock() As Integer

        Return Interlocked.Increment(_locks)

    End Function

    ''' <summary>
    ''' Reaching zero calls quit. For example, lock, lock, unlock, unlock gives counts 1, 2, 1, 0,
    ''' and the last call posts WM_QUIT. An unlock with no locks held takes the count to -1 and does
    ''' not quit.
    ''' </summary>
    Public Function unlock() As Integer

        Dim result As Integer = Interlocked.Decrement(_locks)
        If result = 0 Then quit()
        Return result

    End Function

    Public Function get_locks_count() As Integer

        Return _locks

    End Function

    ''' <summary>
    ''' Ends the loop only when _main_thread_id is the thread running message_loop; the result of
    ''' PostThreadMessage is ignored.
    ''' </summary>
    Public Sub quit()

        log("Сервер COM выход")
        PostThreadMessage(_main_thread_id, WM_QUIT, UIntPtr.Zero, IntPtr.Zero)

    End Sub

#End Region

#Region " private "

    ''' <summary>
    ''' The body is empty, so every log call in this module has no effect.
    ''' </summary>
    Private Sub log(ByVal message As String)

    End Sub

#End Region

#Region " Imports PInvoke "

    Public ReadOnly IID_IPreviewHandler As New Guid(GUID_IPreviewHandler)
    Public ReadOnly IID_IThumbnailProvider As New Guid(GUID_IThumbnailProvider)
    Public ReadOnly IID_IInitializeWithFile As New Guid(GUID_IInitializeWithFile)
    Public ReadOnly IID_IInitializeWithStream As New Guid(GUID_IInitializeWithStream)
    Public ReadOnly IID_IInitializeWithItem As New Guid(GUID_IInitializeWithItem)
    Public ReadOnly IID_IMarshal As New Guid(GUID_IMarshal)
    Public ReadOnly IID_IUnknown As New Guid(GUID_IUnknown)
    Public ReadOnly IIID_IObjectWithSite As New Guid(GUID_IObjectWithSite)

    ''' <summary>
    ''' When True, LockServer passes locks to lock and unlock, so clients decide when the server
    ''' quits; when False, locks are ignored.
    ''' </summary>
    Public close_by_client As Boolean = False

#Region "Constants used in the Win32 API calls below"

    <Flags, ComVisible(False)> Private Enum REGCLS As UInteger
        SINGLEUSE = 0
        MULTIPLEUSE = 1
        MULTI_SEPARATE = 2
        SUSPENDED = 4
        SURROGATE = 8
    End Enum

    <Flags, ComVisible(False)> Private Enum CLSCTX As UInteger
        INPROC_SERVER = &H1
        INPROC_HANDLER = &H2
        LOCAL_SERVER = &H4
        INPROC_SERVER16 = &H8
        REMOTE_SERVER = &H10
        INPROC_HANDLER16 = &H20
        RESERVED1 = &H40
        RESERVED2 = &H80
        RESERVED3 = &H100
        RESERVED4 = &H200
        NO_CODE_DOWNLOAD = &H400
        RESERVED5 = &H800
        NO_CUSTOM_MARSHAL = &H1000
        ENABLE_CODE_DOWNLOAD = &H2000
        NO_FAILURE_LOG = &H4000
        DISABLE_AAA = &H8000
        ENABLE_AAA = &H10000
        FROM_DEFAULT_CONTEXT = &H20000
        ACTIVATE_32_BIT_SERVER = &H40000
        ACTIVATE_64_BIT_SERVER = &H80000
    End Enum

#End Region

#Region "Ole32.DLL imports"

    <DllImport("ole32.dll", EntryPoint:="CoInitializeEx")>
    Private Function CoInitializeEx(ByVal pvReserved As IntPtr, ByVal dwCoInit As UInteger) As Integer
    End Function

    <DllImport("ole32.dll", EntryPoint:="CoUninitialize")>
    Private Sub CoUninitialize()
    End Sub

    <DllImport("ole32.dll", EntryPoint:="CoRegisterClassObject")>
    Private Function CoRegisterClassObject(ByRef rclsid As Guid, <MarshalAs(UnmanagedType.Interface)> pUnk As IClassFactory, _
                                           ByVal dwClsContext As CLSCTX, ByVal flags As REGCLS, _
                                           <Out> ByRef lpdwRegister As UInt32) As Integer
    End Function

    <DllImport("ole32.dll", EntryPoint:="CoRevokeClassObject")>
    Private Function CoRevokeClassObject(ByVal dwRegister As UInt32) As UInt32
    End Function

    <DllImport("ole32.dll", EntryPoint:="CoResumeClassObjects")>
    Private Function CoResumeClassObjects() As Integer
    End Function

    <DllImport("ole32.dll", EntryPoint:="CoSuspendClassObjects")>
    Private Function CoSuspendClassObjects() As Integer
    End Function

#End Region

#Region "kernel32.dll imports"

    <DllImport("kernel32.dll", EntryPoint:="GetCurrentThreadId")>
    Private Function GetCurrentThreadId() As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetCurrentProcessId")>
    Private Function GetCurrentProcessId() As UInt32
    End Function

#End Region

#Region "user32.dll imports"

    ''' <summary>
    ''' Managed copy of the Win32 MSG structure that GetMessage fills, so its field order must
    ''' match.
    ''' </summary>
    <ComVisible(False)> Private Structure MSG
        Dim hWnd As IntPtr
        Dim message As UInt32
        Dim wParam As IntPtr
        Dim lParam As IntPtr
        Dim time As UInt32
        Dim pt As Point
    End Structure

    <DllImport("user32.dll", EntryPoint:="GetMessage")>
    Private Function GetMessage(<Out> ByRef lpMsg As MSG, ByVal hWnd As IntPtr, ByVal wMsgFilterMin As UInt32, _
                                ByVal wMsgFilterMax As UInt32) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="TranslateMessage")>
    Private Function TranslateMessage(<[In]> ByRef lpMsg As MSG) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="DispatchMessage")>
    Private Function DispatchMessage(<[In]> ByRef lpMsg As MSG) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="PostThreadMessage")>
    Private Function PostThreadMessage(ByVal idThread As IntPtr, ByVal Msg As UInt32, ByVal wParam As UIntPtr, _
                                       ByVal lParam As IntPtr) As Boolean
    End Function

    Friend Const WM_QUIT As Integer = &H12

#End Region

#End Region

End Module
End Namespace
