' Subclasses a native window by swapping its window procedure for a managed delegate. The
' constructor installs hook_proc through set_window_long with GWL_WNDPROC and keeps the returned
' previous procedure. Each message goes first to the derived proc; only when proc returns False is
' the message forwarded to the old procedure and then to after_default_proc. Dispose puts the old
' procedure back, with before_unhook and after_unhook called around that step. block_refresh
' swallows move, size and paint messages, custom hands messages to caller-supplied functions, and
' debug_monitor passes everything through.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace hook

Public MustInherit Class hook_base : Implements IDisposable

#Region "Интеропы"
    <DllImport("user32.dll", EntryPoint:="CallWindowProc", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function call_window_proc(ByVal lpPrevWndFunc As IntPtr, ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    Private Delegate Function hook_proc_delegate(ByVal hwnd As IntPtr, ByVal msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    ''' <summary>
    ''' The delegate is kept in a field so it stays reachable while native code holds its function
    ''' pointer; if it were collected, the window would call freed code.
    ''' </summary>
    Private hook_proc_d As hook_proc_delegate
#End Region

    ''' <summary>
    ''' Оригинальный обработчик стандартных событий окна
    ''' </summary>
    ''' <remarks>В этот обработчик будут направляться все неотловленные сообщения</remarks>
    Private old_wnd_proc As IntPtr

    ''' <summary>
    ''' Хэндл хукнутого окна
    ''' </summary>
    Protected ReadOnly hooked_handle As IntPtr

    Public ReadOnly Property hooked As Boolean
        Get
            ' False when set_window_long returned zero, and False again once Dispose has restored
            ' the old procedure.
            Return old_wnd_proc <> IntPtr.Zero
        End Get
    End Property

#Region "Constructor"
    Protected Sub New(ByVal hwnd As IntPtr)
        hook_proc_d = AddressOf hook_proc
        ' The returned value is stored both as the target for unhandled messages and as the
        ' procedure that Dispose restores.
        old_wnd_proc = globals.set_window_long(hwnd, globals.window_long_flags.GWL_WNDPROC, Marshal.GetFunctionPointerForDelegate(hook_proc_d))
        hooked_handle = hwnd
    End Sub
#End Region

    Private Function hook_proc(ByVal hwnd As IntPtr, ByVal msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        Dim xmess As Message = Message.Create(hwnd, CType(msg, Int32), wParam, lParam)

        ' proc receives the message by reference, so a handler can set Result for a handled
        ' message or change the fields that are then forwarded.
        If proc(xmess) Then
            Return xmess.Result
        Else ' пропускаем сообщение на стандартный обработчик
            Dim result As IntPtr = call_window_proc(old_wnd_proc, xmess.HWnd, CUInt(xmess.Msg), xmess.WParam, xmess.LParam)

            'Дополнительная обработка после дефолтного обработчика
            after_default_proc(xmess, result)

            Return result
        End If
    End Function

    ''' <summary>
    ''' Функция обработки пользовательского обработчика. Как только функция вернет true, стандартный обработчик вызван не будет
    ''' </summary>
    ''' <param name="msg">Параметры сообщения</param>
    ''' <returns>Вернуть true, чтобы проигнорировать стандартный обработчик</returns>
    Protected MustOverride Function proc(ByRef msg As Message) As Boolean

    ''' <summary>
    ''' Функция обработки сообщения ПОСЛЕ стандартного обработчика
    ''' </summary>
    Protected Overridable Sub after_default_proc(ByVal msg As Windows.Forms.Message, ByRef result As IntPtr)
    End Sub

    Protected Overridable Sub before_unhook()
    End Sub

    Protected Overridable Sub after_unhook()
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' Checking the stored procedure means the window procedure is put back at most once;
            ' disposedValue is set even when nothing was hooked.
            If old_wnd_proc <> IntPtr.Zero Then
                Me.before_unhook()
                globals.set_window_long(hooked_handle, globals.window_long_flags.GWL_WNDPROC, old_wnd_proc)
                old_wnd_proc = IntPtr.Zero
                Me.after_unhook()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

''' <summary>
''' Заглушка для теста
''' </summary>
Public Class debug_monitor : Inherits hook_base

    Public Sub New(ByVal ctl As Windows.Forms.Control)
        ' proc always returns False, so every message reaches the original procedure unchanged.
        MyBase.New(ctl.Handle)
    End Sub

    Protected Overrides Function proc(ByRef msg As Message) As Boolean
        Return False
    End Function
End Class

''' <summary>
''' Блокировка обновления элементов управления
''' </summary>
Public Class block_refresh : Inherits hook_base

    Public Sub New(ByVal ctl As Windows.Forms.Control)
        MyBase.New(ctl.Handle)
    End Sub

    Public Sub New(ByVal handle As IntPtr)
        MyBase.New(handle)
    End Sub

    Protected Overrides Function proc(ByRef msg As Message) As Boolean
        Select Case msg.Msg

            ' Answering 0 and skipping the default procedure stops the window from moving,
            ' resizing, restyling, recalculating or painting its frame while the hook is in place.
            Case &H3, &H5, WM_WINDOWPOSCHANGING, WM_WINDOWPOSCHANGED, &H7C, &H7D, &H83, &H85 'WM_MOVE, WM_SIZE, WM_WINDOWPOSCHANGING, WM_WINDOWPOSCHANGED, WM_STYLECHANGING, WM_STYLECHANGED, WM_NCCALCSIZE, WM_NCPAINT
                msg.Result = CType(0, IntPtr)
                Return True

            Case WM_ERASEBKGND 'WM_ERASEBKGND - перерисовка фона
                ' A nonzero result reports the background as already erased, so no erase is drawn.
                msg.Result = CType(1, IntPtr)
                Return True

            Case Else
                Return False
        End Select
    End Function
End Class

''' <summary>
''' Обработчик с кастомной функцией
''' </summary>
Public Class custom : Inherits hook_base
    Private ReadOnly my_func_pre As Func(Of Message, Boolean)
    ''' <summary>
    ''' Left as Nothing by the two-argument constructor, and after_default_proc checks for that.
    ''' </summary>
    Private ReadOnly my_func_post As Action(Of Message, IntPtr)

    Public Sub New(ByVal ctl As Windows.Forms.Control, ByVal custom_function As Func(Of Message, Boolean))
        MyBase.New(ctl.Handle)
        my_func_pre = custom_function
    End Sub

    Public Sub New(ByVal ctl As Windows.Forms.Control, ByVal custom_function As Func(Of Message, Boolean), ByVal after_default As Action(Of Message, IntPtr))
        MyBase.New(ctl.Handle)
        my_func_pre = custom_function
        my_func_post = after_default
    End Sub

    Protected Overrides Function proc(ByRef msg As Message) As Boolean
        ' Message is a structure passed by value to the function, so any Result the function sets
        ' is not seen by hook_proc.
        Return my_func_pre.Invoke(msg)
    End Function

    Protected Overrides Sub after_default_proc(ByVal msg As Message, ByRef result As IntPtr)
        If my_func_post IsNot Nothing Then
            ' result is passed by value, so the action can read what the default procedure
            ' returned but cannot change what hook_proc returns.
            my_func_post.Invoke(msg, result)
        End If
    End Sub
End Class

End Namespace
