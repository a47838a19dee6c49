' Turns a short history of mouse positions into a coasting animation after the mouse is released.
' add records each position with the milliseconds since the previous one, and get_vector sums the
' last few fast segments, scaled by how quickly they were made, into a launch vector. calc_target
' expands that vector into one point per 10 ms step, using a fixed deceleration along its own
' direction. run_inertia posts in_thread_loop to the caller's synchronization context, which feeds
' interpolated points to a callback on that thread until the path runs out or stop_inertia or
' clear cancels it.
Imports core.extensions

Public Class inertia_driver
    ''' <summary>
    ''' Length of the per-step deceleration vector gravity_delta, which calc_target splits into X
    ''' and Y parts along the launch direction.
    ''' </summary>
    Private Const gravity As Double = 0.01
    ''' <summary>
    ''' Segments of this many pixels or fewer count as no movement in the per-segment get_vector.
    ''' </summary>
    Private Const treshold_len As Integer = 3
    Private Const max_frames As Integer = 10
    Private Const default_frame_pause As Integer = 10
    ''' <summary>
    ''' Extra factor on each segment's time correction: a 20 px move after a 20 ms pause becomes
    ''' 20*10/20*0.7 = 7 px per step.
    ''' </summary>
    Private Const start_scale As Double = 0.7

    Private Structure frame
        Dim point As Point
        Dim time_pause_ms As Integer
    End Structure


#Region "Mouse frames"

    'Последний кадр в frames_got
    Private frames(max_frames) As frame
    'Сколько чего-то в frames, начиная с 0, для пустого массива значение -1
    Private frames_got As Integer = -1
    ''' <summary>
    ''' Restarted on every add, so a frame's pause is the time since the previous add; while it is
    ''' Nothing, add records no pause.
    ''' </summary>
    Private stopwatch As Stopwatch

#End Region


#Region "Inertia points"

    Private inertia_points As List(Of Point)
    Private gravity_delta As PointF

#End Region


#Region "Running"

    ''' <summary>
    ''' gravity_scale starts here, is passed to mul before each step and is multiplied by
    ''' gravity_scale_scale after it.
    ''' </summary>
    Private Const gravity_start_scale As Single = 1
    Private Const gravity_scale_scale As Single = 0.9999

    ''' <summary>
    ''' Set by in_thread_loop while it runs; stop_inertia clears it to end the loop from the loop's
    ''' own thread.
    ''' </summary>
    Private running As Boolean = False
    Private work_dispatcher As System.Windows.Threading.Dispatcher
    Private loop_token As System.Threading.CancellationTokenSource
    Public ReadOnly Property processing() As Boolean
        Get
            Return running
        End Get
    End Property

#End Region


#Region "Mouse frames"

    ''' <summary>
    ''' A repeated point only lengthens the last frame's pause. A new point goes at frames_got,
    ''' which is capped at max_frames, so at most 11 frames are kept. Input during coasting first
    ''' clears both the animation and the history.
    ''' </summary>
    Public Sub add(ByVal pnt As Point)
        If running Then clear()
        If frames_got >= 0 AndAlso frames(frames_got).point = pnt Then
            'Та же самая точка - обновляем время
            If stopwatch IsNot Nothing Then frames(frames_got).time_pause_ms += stopwatch.ElapsedMilliseconds

        Else
            'Сдвигаем в начальный индекс и перезаписываем последний кадр
            array_shift(frames_got)
            If frames_got < max_frames Then frames_got += 1
            With frames(frames_got)
                .point = pnt
                If stopwatch IsNot Nothing Then .time_pause_ms = stopwatch.ElapsedMilliseconds
            End With
        End If
        stopwatch = Stopwatch.StartNew()

    End Sub

    ''' <summary>
    ''' Only moves the count back; the frame stays in the array until a new point overwrites it.
    ''' </summary>
    Public Sub remove_last()
        frames_got -= 1
    End Sub

#End Region


#Region "Inertia points"

    ''' <summary>
    ''' Recomputes the path at scale 1 on every call; with no path it returns the last recorded
    ''' point, which needs at least one frame.
    ''' </summary>
    Public Function get_target_point() As Point
        calc_target()
        If inertia_points Is Nothing OrElse inertia_points.Count = 0 Then
            Return frames(frames_got).point
        Else
            Return inertia_points.Last
        End If
    End Function
    ''' <summary>
    ''' Offset from the last mouse point to where coasting would end, or Point.Empty when there is
    ''' no path.
    ''' </summary>
    Public Function get_target_delta_point() As Point
        calc_target()
        If inertia_points Is Nothing OrElse inertia_points.Count = 0 Then
            Return Point.Empty
        Else
            Return inertia_points.Last - frames(frames_got).point
        End If
    End Function

    'Суммарный вектор
    Public Function get_vector() As PointF
        get_vector = New PointF
        Dim vector_count As Integer = 2
        ' Walks back from the newest frame, summing at most 2 non-empty segments within a 50 ms
        ' budget. Each frame's pause is charged before its segment is read, so a long pause still
        ' lets that segment count but stops the walk after it.
        Dim time_pause As Integer = max_frames * 5
        Dim idx As Integer = frames_got
        While vector_count > 0 AndAlso idx > 0 AndAlso time_pause > 0
            time_pause -= frames(idx).time_pause_ms
            Dim vect_part As Point = get_vector(idx)
            If vect_part <> Point.Empty Then
                get_vector += vect_part
                vector_count -= 1
            End If
            idx -= 1
        End While
        get_vector.invert()
    End Function

    ''' <summary>
    ''' Leaves inertia_points as Nothing when the launch vector is zero, otherwise one point per 10
    ''' ms step, starting after the last mouse point.
    ''' </summary>
    Private Sub calc_target(Optional ByVal distance_scale As Single = 1)
        inertia_points = Nothing
        Dim start_vector As PointF = get_vector()
        If start_vector.X = 0 AndAlso start_vector.Y = 0 Then Return
        If distance_scale <> 1 Then
            start_vector.X *= distance_scale
            start_vector.Y *= distance_scale
        End If
        ' Atan only yields angles in -pi/2..pi/2, so cos is never negative and both signs are
        ' fixed below. When Y is 0, the Single division gives infinity and Atan gives ±pi/2,
        ' putting all deceleration on X.
        Dim angle As Double = Math.Atan(start_vector.X / start_vector.Y)
        'gravity - это скорость в пройденном расстоянии за 10 миллисекунд
        gravity_delta = New PointF(Math.Sin(angle) * gravity, Math.Cos(angle) * gravity)

        If start_vector.X <> 0 AndAlso Math.Sign(gravity_delta.X) <> Math.Sign(start_vector.X) Then
            gravity_delta.X = -gravity_delta.X
        End If
        If start_vector.Y <> 0 AndAlso Math.Sign(gravity_delta.Y) <> Math.Sign(start_vector.Y) Then
            gravity_delta.Y = -gravity_delta.Y
        End If

        Dim last_point As Point = frames(frames_got).point
        Dim old_point As New PointF(last_point.X, last_point.Y)
        Dim gravity_scale As Single = gravity_start_scale

        ' Built under the same lock that clear takes.
        SyncLock Me
            inertia_points = New List(Of Point)
            ' And, not AndAlso, so both extension calls run on every test; each pass stores the
            ' advanced position rounded to Integer.
            While start_vector.mul(gravity_scale) And start_vector.up_zero_subtract(gravity_delta)
                gravity_scale *= gravity_scale_scale
                old_point.add(start_vector)
                inertia_points.Add(New Point(old_point.X, old_point.Y))
            End While
        End SyncLock
    End Sub
    'idx является действительным индексом, больше нуля, но не больше frames_got
    Private Function get_vector(ByVal idx As Integer) As Point
        ' idx 0 has no earlier frame, so it and anything past frames_got throw.
        If idx > 0 AndAlso idx <= frames_got Then
            get_vector = frames(idx - 1).point - frames(idx).point
            If treshold_len < Math.Sqrt(Math.Pow(get_vector.X, 2) + Math.Pow(get_vector.Y, 2)) Then
                '10 - время шага (где-то в таймере указано 10 мс)
                'frames(idx).time_pause_ms - время движения мыши (где-то в таймере время простоя, но суть одна и та же)
                'Физически ошибку мы правим таким образом
                'vector = vector * time_step / time_pause * scale
                'ОСТОРОЖНО! ДЕЛАЕМ ОГРАНИЧЕНИЕ НА ВРЕМЯ ПРОСТОЯ
                Dim time_scale As Double = 10 / Math.Max(frames(idx).time_pause_ms, 2) * start_scale
                ' Pauses under 2 ms count as 2 ms, capping the factor at 10/2*0.7 = 3.5; CInt
                ' rounds to nearest.
                get_vector.X = CInt(get_vector.X * time_scale)
                get_vector.Y = CInt(get_vector.Y * time_scale)
            Else
                Return Point.Empty
            End If
        Else
            Throw New Exception("Индекс вне допустимого диапазона inertia_driver.get_vector")
        End If
    End Function

#End Region


#Region "Running"

    ''' <summary>
    ''' Runs on the thread whose context run_inertia posted to, so act runs there too, and pumps
    ''' that thread's messages while waiting. Each step reads the inertia_points field, not points.
    ''' </summary>
    Private Sub in_thread_loop(ByVal act As Action(Of Point),
                          ByVal ct As System.Threading.CancellationTokenSource,
                          ByVal points As List(Of Point))

        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim last_num As Integer = 0
        Dim num As Single
        Dim old_num_pnt As New Point(Integer.MaxValue, Integer.MaxValue)
        Dim busy_count As Integer = 0
        running = True

        While running And Not ct.IsCancellationRequested
            busy_count += 1
            ' At 23 ms num is 1.3 and last_num becomes 2; at 25 ms num is 1.5, below 2, so it
            ' waits 5 ms. On the first pass num is about -1, and the 10 ms wait keeps
            ' get_time_point off index -1.
            num = sw.ElapsedMilliseconds / 10 - 1
            ' Every sixth pass also pumps messages at least once, even when the computed wait is
            ' zero or negative.
            If num < last_num OrElse busy_count > 5 Then
                in_thread_pause((last_num - num) * 10)
                busy_count = 0
            ElseIf num >= last_num Then
                last_num = Math.Ceiling(num)
                Dim new_num_pnt As Point = get_time_point(sw.ElapsedMilliseconds, inertia_points)
                ' Point.Empty marks the end of the path, so a computed point at (0,0) also ends
                ' coasting.
                If new_num_pnt = Point.Empty Then
                    stop_inertia()
                    Exit While
                ElseIf new_num_pnt <> old_num_pnt Then
                    act.Invoke(new_num_pnt)
                End If
                ' act fires only on change, so repeated rounded positions are not resent.
                old_num_pnt = new_num_pnt
            End If
        End While
        running = False
    End Sub

    Private Sub in_thread_pause(ByVal ms As Integer)
        Dim sw As Stopwatch = Stopwatch.StartNew
        Do
            ' Lets the UI handle input, such as add or stop_inertia, during the wait.
            Application.DoEvents()
        Loop While sw.ElapsedMilliseconds < ms
    End Sub

    Private Function get_time_point(ByVal elasped_time As Integer, ByVal points As List(Of Point)) As Point
        'Определение ближайшей точки
        Dim num As Integer = elasped_time \ 10 - 1
        Dim part As Single = elasped_time / 10 - num - 1
        If num >= 0 AndAlso num < points.Count Then
            get_time_point = points(num)
            If num < points.Count - 1 AndAlso part > 0.001 Then
                Dim add_point As Point = points(num + 1)
                get_time_point.X += (add_point.X - get_time_point.X) * part
                get_time_point.Y += (add_point.Y - get_time_point.Y) * part
            End If
        Else
            Return Point.Empty
        End If
    End Function

    Public Sub run_inertia(ByVal act As Action(Of Point), Optional ByVal multiply As Single = 1)
        ' At least two frames are needed to form a segment.
        If frames_got <= 0 Then Return
        ' Counts how long the mouse held still before release, which slows the last segment and
        ' uses up the time budget.
        If stopwatch IsNot Nothing Then frames(frames_got).time_pause_ms += stopwatch.ElapsedMilliseconds
        ' Remembered so stop_inertia can tell whether it is called on the loop's thread.
        work_dispatcher = Windows.Threading.Dispatcher.CurrentDispatcher
        stop_inertia()
        calc_target(multiply)
        If inertia_points Is Nothing OrElse inertia_points.Count = 0 Then Return
        loop_token = New System.Threading.CancellationTokenSource()
        ' The loop is queued on the calling thread's message loop (Mono pumps no WPF dispatcher
        ' there), so this returns before the first point is sent.
        Threading.SynchronizationContext.Current.Post(Sub(state) in_thread_loop(act, loop_token, inertia_points), Nothing)
    End Sub
    Public Sub stop_inertia()
        If loop_token IsNot Nothing Then
            loop_token.Cancel()
            loop_token = Nothing
            ' On the loop's thread the loop is suspended inside DoEvents, so spinning would never
            ' end; clearing running lets it exit once control returns. Other threads wait for it
            ' to finish.
            If work_dispatcher Is Windows.Threading.Dispatcher.CurrentDispatcher Then
                running = False
            Else
                While running
                    System.Threading.Thread.SpinWait(1)
                End While
            End If
        End If
        stopwatch = Nothing
    End Sub

#End Region


#Region "Clear"

    Public Sub clear()
        SyncLock Me
            stop_inertia()
            frames_got = -1
        End SyncLock
    End Sub
    ''' <summary>
    ''' Moves frames 1..to_index down one slot, discarding frames(0); to_index 0 or -1 copies
    ''' nothing.
    ''' </summary>
    Private Sub array_shift(ByVal to_index As Integer)
        For i As Integer = 1 To to_index
            frames(i - 1) = frames(i)
        Next
    End Sub

#End Region

End Class
