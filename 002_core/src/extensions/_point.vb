Namespace extensions
'''<summary>
'''Работа с алгебраическими точками
'''</summary>
Public Module _point
    ''' <summary>
    ''' Sequential layout of two 32-bit integers matches the Win32 POINT structure for interop.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)> _
    Public Structure POINTAPI
        Public x As Integer
        Public y As Integer

        Public Shared Widening Operator CType(ByVal p As POINTAPI) As Drawing.Point
            Return New Drawing.Point(p.x, p.y)
        End Operator

        Public Shared Widening Operator CType(ByVal p As POINTAPI) As Drawing.Size
            Return New Drawing.Size(p.x, p.y)
        End Operator
    End Structure

    '''<summary>
    ''' Уменьшает точку на вторую, если результат сохраняет знак (первой ненулевой координаты) точки first.
    ''' точка second вычитается из first. Если обе точки одного знака, то после вычитания они остаются одного знака
    ''' (нуля включительно). first будет изменена меняя знак через ноль если он изменяется после вычитания точек.
    ''' </summary>
    ''' <param name="first">точка из которой вычитают</param>
    ''' <param name="second">точка которую вычитают</param>
    ''' <returns>возвращает True если изменения были выполнены, False в противном случае</returns>
    <System.Runtime.CompilerServices.Extension()> Public Function up_zero_subtract(ByRef first As Drawing.PointF, ByVal second As Drawing.PointF) As Boolean
        ' Each axis must keep exactly its sign, with zero counting as a sign of its own. If either
        ' axis fails, first is left unchanged. Example: (5,3) minus (2,1) gives (3,2) and True;
        ' (5,3) minus (5,1) would make X zero, so False.
        If (Math.Sign(first.X) = Math.Sign(first.X - second.X)) AndAlso (Math.Sign(first.Y) = Math.Sign(first.Y - second.Y)) Then
            'обе точки отрицательные   или    обе положительные
            first.X -= second.X
            first.Y -= second.Y
            Return True
        End If

        Return False    'Выходим если хоть одна ось меняет знак.
    End Function


    '''<summary>
    ''' Уменьшает точку first на вторую, не меняя знаков.
    ''' точка second вычитается из first.
    ''' </summary>
    ''' <param name="first">точка из которой вычитают</param>
    ''' <param name="second">точка которую вычитают</param>
    ''' <returns>возвращает True</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function subtract(ByRef first As Drawing.PointF, ByVal second As Drawing.PointF) As Boolean
        ' No sign check here; the result may cross zero and True is always returned.
        first.X -= second.X
        first.Y -= second.Y
        Return True
    End Function

    '''<summary>
    ''' Инвертирует знаки точки
    ''' </summary>
    ''' <param name="first">точка у которой будут инвертированы знаки</param>
    <System.Runtime.CompilerServices.Extension()> Public Function invert(ByRef first As Drawing.PointF) As Boolean
        first.X = -first.X
        first.Y = -first.Y
        Return True
    End Function

    '''<summary>
    ''' Инвертирует знаки точки
    ''' </summary>
    ''' <param name="P">точка у которой будут инвертированы знаки</param>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function invert(ByVal P As Drawing.Point) As Drawing.Point
        Return New Drawing.Point(-P.X, -P.Y)
    End Function


    '''<summary>
    ''' Увеличивает точку first на вторую, не изменяя знаков.
    ''' точка second прибаляется к first.
    ''' </summary>
    ''' <param name="first">точка которая увеличивается</param>
    ''' <param name="second">точка которой увеличиваем first</param>
    ''' <returns>возвращает True</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function add(ByRef first As Drawing.PointF, ByVal second As Drawing.PointF) As Boolean
        first.X += second.X
        first.Y += second.Y
        Return True
    End Function

    '''<summary>
    ''' Умножает точку first на second
    ''' </summary>
    ''' <param name="first">точка которая умножается</param>
    ''' <param name="second">число на которое будет умножена точка</param>
    ''' <returns>возвращает True</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function mul(ByRef first As Drawing.PointF, ByVal second As Single) As Boolean
        first.X *= second
        first.Y *= second
        Return True
    End Function

    '''<summary>
    ''' Умножает точку first на second
    ''' </summary>
    ''' <param name="first">точка которая умножается</param>
    ''' <param name="second">число на которое будет умножена точка</param>
    ''' <returns>возвращает True</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function mul(ByRef first As Drawing.Point, ByVal second As Single) As Boolean
        ' The Single product is narrowed back to Integer with banker's rounding: 3 * 0.5 gives 2
        ' and 5 * 0.5 also gives 2.
        first.X *= second
        first.Y *= second
        Return True
    End Function


    '''<summary>
    ''' Преобразует точку ByRef first в Point.
    ''' Числа приводятся делением с побитовой точностью 1 и последующим округлением
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function to_point(ByRef first As Drawing.PointF) As Drawing.Point
        ' Coordinates are rounded to the nearest integer, halves to even; first is not modified
        ' despite ByRef.
        Return New Drawing.Point(first.X, first.Y)
    End Function

    '''<summary>
    ''' Преобразует точку ByRef first в PointF
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function to_pointf(ByRef first As Drawing.Point) As Drawing.PointF
        Return New Drawing.PointF(first.X, first.Y)
    End Function


    '''<summary>
    ''' Возвращает длину (ширину) отрезка из двух точек
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function line_length(ByVal pt1 As Drawing.Point, ByVal pt2 As Drawing.Point) As Single
        Return Math.Sqrt((pt1.X - pt2.X) ^ 2 + (pt1.Y - pt2.Y) ^ 2)
    End Function

    '''<summary>
    ''' Возвращает точку, которая отстоит от заданной точки на заданном расстоянии (в пикселях) в сторону другой точки.
    ''' </summary>
    ''' <param name="point">Точка от которой необходимо переместиться</param>
    ''' <param name="to_point">Точка в сторону которой необходимо переместиться</param>
    ''' <param name="pixels_move">Пиксели(единицы расстояния) на которые необходимо переместиться</param>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function move_point(ByVal point As Drawing.Point, ByVal to_point As Drawing.Point, _
                               ByVal pixels_move As Single) As Drawing.Point
        Dim dX As Integer = to_point.X - point.X : Dim dY As Integer = to_point.Y - point.Y
        If dX = 0 AndAlso dY = 0 Then Return point 'Направления нет - точка остаётся на месте

        ' Atan only returns angles in (-π/2, π/2), so the cosine is never negative and the
        ' direction is lost; the next two lines restore the signs from dX and dY. With dY = 0 the
        ' Double division yields infinity and the move runs along X only. Example: from (0,0)
        ' towards (3,-4) by 5, Atan(-0.75) gives sin -0.6 and cos 0.8, so pt is (-3,4) and the
        ' sign fixes turn it into (3,-4).
        Dim tan As Double = Math.Atan(dX / dY)                          'Угол по тангенсу (тангенс = dX/dY)
        Dim pt As New PointF(Math.Sin(tan) * pixels_move, Math.Cos(tan) * pixels_move) 'Приведение к координатам x,y

        If dX <> 0 AndAlso Math.Sign(pt.X) <> Math.Sign(dX) Then pt.X = -pt.X   'По оси X в правильную сторону
        If dY <> 0 AndAlso Math.Sign(pt.Y) <> Math.Sign(dY) Then pt.Y = -pt.Y   'По оси Y в правильную сторону

        ' The sums are Single and are rounded when narrowed to Integer.
        Return New Drawing.Point(point.X + pt.X, point.Y + pt.Y) 'Переместили точку и отдаем
    End Function
End Module
End Namespace
