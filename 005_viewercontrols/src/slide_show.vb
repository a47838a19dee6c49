' Runs a timed slideshow over a bitmap_view on a thread-pool thread. Each cycle waits either delay
' or the rest of the current animation loop, raises progress events if they are enabled, then
' raises next_slide, whose handler may end the show. start and stop atomically swap a
' CancellationTokenSource. A loop raises stopped itself only if its token is still the current
' one. All events except those fired from stop are raised on the worker thread.
Imports core
Imports core.mod_math
Public Class slide_show
    Public Class progress_event_argument
        Inherits EventArgs
        Public slide_completed As Single
    End Class
    Public Class next_slide_event_argument
        Inherits EventArgs
        Public ms_elasped As Integer
        Public stop_slide_show As Boolean = False
        Friend Sub New(ms As Integer)
            ms_elasped = ms
        End Sub
    End Class
    Public Const default_slide_show_pause As Integer = 3000 '3 seconds
    Public delay As Integer = default_slide_show_pause
    Public progress_grade As Integer = 100
    ''' <summary>
    ''' One argument object is reused for every progress event, so handlers should copy
    ''' slide_completed rather than keep the object.
    ''' </summary>
    Dim pea As New progress_event_argument
    Public Property enable_progress_event As Boolean = False
    Public Event next_slide As EventHandler(Of next_slide_event_argument)
    Public Event progress As EventHandler(Of progress_event_argument)
    Public Event stopped As EventHandler
    Public Event starting As EventHandler
    Private ReadOnly view As bitmap_view
    Private slide_show_token As Threading.CancellationTokenSource
    Public Sub New(over As bitmap_view)
        view = over
    End Sub
    Private Sub slide_show_loop(token As Threading.CancellationToken)
        RaiseEvent starting(Me, New EventArgs())
        Dim show_watch As New Stopwatch,
            wait_time As Integer
        Do
            wait_time = delay
            show_watch.Restart()
            With view
                If .is_animation Then
                    Dim l As Single = .animation_loops
                    ' The wait is the rest of the current animation loop plus 10 ms. For example,
                    ' with length 2000 and 2.25 loops, 0.75 of a loop remains, giving 1500 + 10 =
                    ' 1510.
                    wait_time = CInt(.animation_lenght * (1 - (l - Math.Floor(l))) + 10)
                    If wait_time < 750 Then '0.75 seconds: no değer verilirse sorun oluşabiliyor, 
                        ' Short waits are multiplied by the whole quotient of 3000: a 400 ms wait
                        ' becomes 400 * 7 = 2800.
                        wait_time *= default_slide_show_pause \ wait_time
                    End If
                End If
            End With
            If wait_time > show_watch.ElapsedMilliseconds Then
                Dim last_percent As Integer = 0
                Do While show_watch.ElapsedMilliseconds < wait_time
                    If enable_progress_event Then
                        ' Cancellation is checked here only when progress events are on; otherwise
                        ' the full wait runs before the check at 134.
                        If token.IsCancellationRequested Then Exit Do
                        ' Progress is rounded to steps of 1/progress_grade. For example, 1500 of
                        ' 3000 ms with a grade of 100 gives 50, reported as 0.5.
                        Dim cp As Integer = CInt(show_watch.ElapsedMilliseconds / wait_time * progress_grade)
                        If cp <> last_percent Then
                            last_percent = cp
                            pea.slide_completed = last_percent / progress_grade
                            RaiseEvent progress(Me, pea)
                        End If
                    End If
                    Threading.Thread.Sleep(1)
                Loop
            End If
            If token.IsCancellationRequested Then Exit Do
            Dim ne As New next_slide_event_argument(CInt(show_watch.ElapsedMilliseconds))
            RaiseEvent next_slide(Me, ne)
            If ne.stop_slide_show Then Exit Do
        Loop
        ' The loop clears the token only if it is still the current one, so a loop replaced by
        ' start, or already ended by stop, never cancels a newer show or raises stopped a second
        ' time.
        Dim cts = slide_show_token
        If cts IsNot Nothing AndAlso
            cts.Token =
             token AndAlso
            Threading.Interlocked.CompareExchange(slide_show_token, Nothing, cts) Is cts Then
            cts.Cancel()
            display_required_off()
            RaiseEvent stopped(Me, New EventArgs())
        End If
    End Sub
    Public Sub start()
        ' The old source is cancelled after the swap, so the previous loop ends on its next check.
        Threading.Interlocked.Exchange(slide_show_token, New Threading.CancellationTokenSource)?.Cancel()
        Threading.ThreadPool.QueueUserWorkItem(AddressOf slide_show_loop, slide_show_token.Token)
        display_required_on()
    End Sub
    Public Function [stop]() As Boolean
        ' Returns True only if a show was running and this call ended it.
        Dim cts = Threading.Interlocked.Exchange(slide_show_token, Nothing)
        If cts IsNot Nothing Then
            cts.Cancel()
            display_required_off()
            RaiseEvent stopped(Me, New EventArgs())
            Return True
        End If
        Return False
    End Function
    Public ReadOnly Property running As Boolean
        Get
            Dim cts = slide_show_token
            Return cts IsNot Nothing AndAlso Not cts.IsCancellationRequested
        End Get
    End Property
End Class
