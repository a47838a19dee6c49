' Hosts COM class factories in this process as a local server. register_localserver_factory
' collects factories by CLSID string. run registers them all in a suspended state, resumes them
' together, and pumps a Win32 message loop on its own thread until WM_QUIT arrives. Object
' lifetime is counted through lock and unlock; when the count falls to zero, quit posts WM_QUIT to
' the thread recorded by prepare_loop. run then revokes every registration through its stored
' cookie and stops the periodic GC timer. Factories must be added before run, and the _running
' flag keeps a second concurrent run from starting.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports viewer_com.old_interface
Imports viewer_com.exe_server
Imports System.Reflection

Namespace exe_server

<ComVisible(False)> Public Module main
#Region "API"

    <DllImport("ole32.dll")> _
    Private Function CoInitializeEx(pvReserved As IntPtr, dwCoInit As UInteger) As Integer
    End Function

    <DllImport("ole32.dll")> _
    Private Sub CoUninitialize()
    End Sub

    <DllImport("ole32.dll")> _
    Private Function CoRegisterClassObject(ByRef rclsid As Guid, <MarshalAs(UnmanagedType.Interface)> pUnk As IClassFactory, _
                                           dwClsContext As CLSCTX, flags As REGCLS, <Out()> ByRef lpdwRegister As UInteger) As Integer
    End Function

    <DllImport("ole32.dll")> _
    Private Function CoRevokeClassObject(dwRegister As UInteger) As UInteger
    End Function

    <DllImport("ole32.dll")> _
    Private Function CoResumeClassObjects() As Integer
    End Function

    <DllImport("ole32.dll")> _
    Private Function CoSuspendClassObjects() As Integer
    End Function

#End Region

#Region "stetus server"

    ''' <summary>
    ''' Guards only the check-and-set of _running in run, so two callers cannot both start the loop.
    ''' </summary>
    Private _sync_root As Object = New Object()
    Private _running As Boolean = False

    ReadOnly Property running As Boolean
        Get
            Return _running
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Forces a collection every 50 seconds while the server runs; it is created in prepare_loop
    ''' and disposed in post_message_loop.
    ''' </summary>
    Dim _gcTimer As System.Threading.Timer
    Private Sub GarbageCollect(ByVal stateInfo As Object)
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Keyed by CLSID string, so registering the same key twice replaces the earlier factory.
    ''' </summary>
    Private _factories As New Dictionary(Of String, IClassFactory)

    ''' <summary>
    ''' REGCLS.SUSPENDED keeps the class hidden from clients until CoResumeClassObjects, so all
    ''' classes become available at once. On a nonzero HRESULT, every cookie registered so far is
    ''' revoked and the code is thrown in hex.
    ''' </summary>
    Friend Sub register_localserver_class_factory(class_id As String, class_factory As IClassFactory)
        Dim g As Guid = New Guid(class_id)
        Dim ind As Integer = _cookie_objects.Length
        ' Grows the array by one: with length n, ReDim to upper bound n gives a new slot n, which
        ' CoRegisterClassObject fills ByRef with the cookie.
        ReDim Preserve _cookie_objects(ind)
        Dim res As Integer = CoRegisterClassObject(g, class_factory, CLSCTX.LOCAL_SERVER, REGCLS.MULTIPLEUSE Or REGCLS.SUSPENDED, _cookie_objects(ind))
        If res <> 0 Then
            revoke_registrations()
            Throw New ApplicationException("CoRegisterClassObject failed w/err 0x" + res.ToString("X"))
        End If
    End Sub

    ''' <summary>
    ''' In-process variant without SUSPENDED, so the class is available as soon as the call
    ''' succeeds. Its cookie is kept for revoke_registrations as well.
    ''' </summary>
    Friend Sub register_inprocserver_class_factory(class_id As String, class_factory As IClassFactory)
        Dim g As Guid = New Guid(class_id)
        Dim ind As Integer = _cookie_objects.Length
        ReDim Preserve _cookie_objects(ind)
        Dim res As Integer = CoRegisterClassObject(g, class_factory, CLSCTX.INPROC_SERVER, REGCLS.MULTIPLEUSE, _cookie_objects(ind))
        log("CoRegisterClassObject ...  = " & res)

        If res <> 0 Then Throw New ApplicationException("CoRegisterClassObject failed w/err 0x" + res.ToString("X"))
    End Sub
#Region "register assembly classes"

    Public Sub register_localserver_factory(GUID As String, class_factory As IClassFactory)
        _factories(GUID) = class_factory
    End Sub

#End Region

    ''' <summary>
    ''' Registers every collected factory. Only when at least one cookie exists does it resume them,
    ''' record the thread, reset _locks and start the GC timer.
    ''' </summary>
    Friend Sub prepare_loop()
        For Each kp In _factories
            register_localserver_class_factory(kp.Key, kp.Value)
        Next

        If _cookie_objects.Count > 0 Then
            ' The thread id recorded below must belong to the thread that then runs message_loop,
            ' because quit posts WM_QUIT to that thread's queue. run calls both on the same
            ' thread.
            Dim res As Integer = CoResumeClassObjects()
            log("CoResumeClassObjects ...  = " & res)

            If res <> 0 Then
                revoke_registrations()
                Throw New ApplicationException("CoResumeClassObjects failed w/err 0x" + res.ToString("X"))
            End If

            ' Надо вызвать в потоке выполнения
            _main_thread_id = GetCurrentThreadId()

            ' Start with zero outstanding locks
            _locks = 0

            ' A due time and period of 50000 ms give the first collection after 50 s and one every
            ' 50 s after that.
            _gcTimer = New System.Threading.Timer(New TimerCallback(AddressOf GarbageCollect), Nothing, 50000, 50000)

        End If
    End Sub

#Region "message loop and exit"

    ''' <summary>
    ''' Sequential layout mirrors the Win32 MSG structure so GetMessage can fill it through
    ''' marshalling.
    ''' </summary>
    <ComVisible(False), StructLayout(LayoutKind.Sequential)> _
    Private Structure MSG
        Public hWnd As IntPtr
        Public message As UInteger
        Public wParam As IntPtr
        Public lParam As IntPtr
        Public time As UInteger
        Public pt As System.Drawing.Point
    End Structure
    Friend Const WM_QUIT As Integer = &H12

    <DllImport("kernel32.dll")> _
    Private Function GetCurrentThreadId() As IntPtr
    End Function
    <DllImport("kernel32.dll")> _
    Private Function GetCurrentProcessId() As UInteger
    End Function
    <DllImport("user32.dll")> _
    Private Function GetMessage(<Out()> ByRef lpMsg As MSG, hWnd As IntPtr, wMsgFilterMin As UInteger, wMsgFilterMax As UInteger) As Boolean
    End Function
    <DllImport("user32.dll")> _
    Private Function TranslateMessage(<[In]()> ByRef lpMsg As MSG) As Boolean
    End Function
    <DllImport("user32.dll")> _
    Private Function DispatchMessage(<[In]()> ByRef lpMsg As MSG) As IntPtr
    End Function
    <DllImport("user32.dll")> _
    Private Function PostThreadMessage(idThread As IntPtr, wMsg As UInteger, wParam As UIntPtr, lParam As IntPtr) As Boolean
    End Function

    Private _main_thread_id As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' The message loop.
    ''' </summary>
    Friend Sub message_loop()
        Dim current_msg As MSG
        ' A null window handle and filter range 0..0 take every message for this thread. WM_QUIT
        ' makes GetMessage return zero, which ends the loop.
        While GetMessage(current_msg, IntPtr.Zero, 0, 0)
            TranslateMessage(current_msg)
            DispatchMessage(current_msg)
        End While
    End Sub

    Dim _cookie_objects() As UInteger = {}

    ''' <summary>
    ''' Cookies still at 0 are skipped, for example a slot whose registration did not succeed.
    ''' </summary>
    Private Sub revoke_registrations()
        For Each ck In _cookie_objects
            If ck <> 0 Then CoRevokeClassObject(ck)
        Next
    End Sub

    Friend Sub post_message_loop()
        revoke_registrations()
        If _gcTimer IsNot Nothing Then _gcTimer.Dispose()
        ' Waits one second after revoking before run returns and clears _running.
        Thread.Sleep(1000)
    End Sub

    ''' <summary>
    ''' Запустить поток обработки сообщений
    ''' </summary>
    Sub run()
        ' A caller that finds the server already running returns at once, without waiting for the
        ' loop.
        SyncLock _sync_root
            If _running Then Exit Sub
            _running = True
        End SyncLock

        Try
            If _factories.Count = 0 Then Throw New Exception("Не заданы классы хостится")

            prepare_loop()
            log("Запущен сервер COM объектво")
            message_loop()
            log("Сервер COM остановлен")
            post_message_loop()

        Finally
            ' Cleared in Finally, so run can be called again after a normal stop or after an
            ' exception from prepare_loop.
            _running = False
        End Try
    End Sub

#End Region

#Region "usefull api"

    ''' <summary>
    ''' Count of outstanding locks; Interlocked keeps changes atomic when they come from several
    ''' threads.
    ''' </summary>
    Dim _locks As Integer = 0

    Function [lock]() As Integer
        Return System.Threading.Interlocked.Increment(_locks)
    End Function

    ''' <summary>
    ''' Quits only when the count reaches exactly zero. For example, two locks give 1 and 2, and two
    ''' unlocks give 1 and then 0, which posts WM_QUIT.
    ''' </summary>
    Function unlock() As Integer
        Dim res As Integer = Interlocked.Decrement(_locks)

        If res = 0 Then
            quit()
        End If

        Return res
    End Function

    Function get_locks_count() As Integer
        Return _locks
    End Function

    ''' <summary>
    ''' Posts to _main_thread_id. Before prepare_loop has run, that id is still IntPtr.Zero.
    ''' </summary>
    Sub quit()
        log("Сервер COM выход")
        PostThreadMessage(_main_thread_id, WM_QUIT, UIntPtr.Zero, IntPtr.Zero)
    End Sub

#End Region

#Region "log"
    ''' <summary>
    ''' Has no body, so every log call in this module has no effect.
    ''' </summary>
    Private Sub log(message As String)
    End Sub
#End Region

#Region "OLE22DEF.H"
#Region "DEF.H"
    ''' <summary>
    ''' Flag values passed as dwClsContext; this module uses only LOCAL_SERVER and INPROC_SERVER.
    ''' </summary>
    <ComVisible(False), Flags()> _
    Private Enum CLSCTX As UInteger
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

    ''' <summary>
    ''' Flags are combined with Or; for example, MULTIPLEUSE Or SUSPENDED gives 5. MULTIPLEUSE lets
    ''' one registered factory serve many client requests.
    ''' </summary>
    <ComVisible(False), Flags()> _
    Private Enum REGCLS As UInteger
        SINGLEUSE = 0
        MULTIPLEUSE = 1
        MULTI_SEPARATE = 2
        SUSPENDED = 4
        SURROGATE = 8
    End Enum

#End Region

#End Region

#Region "CopyHook - FromShare.cpp"

    ''' <summary>
    ''' The same interface IDs are kept both as strings and as Guid values below.
    ''' </summary>
    Public Const GUID_IPreviewHandler As String = "8895b1c6-b41f-4c1c-a562-0d564250836f"
    Public Const GUID_IThumbnailProvider As String = "e357fccd-a995-4576-b01f-234630154e96"
    Public Const GUID_IInitializeWithFile As String = "b7d14566-0509-4cce-a71f-0a554233bd9b"
    Public Const GUID_IInitializeWithStream As String = "b824b49d-22ac-4161-ac8a-9916e8fa3f7f"
    Public Const GUID_IInitializeWithItem As String = "7f73be3f-fb79-493c-a6c7-7ee14e245841"

    Public ReadOnly IID_IPreviewHandler As New Guid("8895b1c6-b41f-4c1c-a562-0d564250836f")
    Public ReadOnly IID_IThumbnailProvider As New Guid("e357fccd-a995-4576-b01f-234630154e96")
    Public ReadOnly IID_IInitializeWithFile As New Guid("b7d14566-0509-4cce-a71f-0a554233bd9b")
    Public ReadOnly IID_IInitializeWithStream As New Guid("b824b49d-22ac-4161-ac8a-9916e8fa3f7f")
    Public ReadOnly IID_IInitializeWithItem As New Guid("7f73be3f-fb79-493c-a6c7-7ee14e245841")

#End Region

#Region "other"
    Public Const GUID_IMarshal As String = "00000003-0000-0000-C000-000000000046"
    Public Const GUID_IUnknown As String = "00000000-0000-0000-C000-000000000046"
    Public Const GUID_IObjectWithSite As String = "fc4801a3-2ba9-11cf-a229-00aa003d7352"

    Public ReadOnly IID_IMarshal As New Guid("00000003-0000-0000-C000-000000000046")
    Public ReadOnly IID_IUnknown As New Guid("00000000-0000-0000-C000-000000000046")
    Public ReadOnly IIID_IObjectWithSite As New Guid("fc4801a3-2ba9-11cf-a229-00aa003d7352")

#End Region

#Region "server Used - close VIEWER COM NOT FIX BROKEN EXECUTABLE"
    Public close_by_client As Boolean = False
#End Region

End Module
End Namespace
