' Helpers for Drawing.Size: width, area and two-sided comparisons, fit-to-box scale factors,
' per-component arithmetic and min/max, and label-style placement of content inside a rectangle.
' Results computed in floating point go back to Integer through Visual Basic conversion, which
' rounds rather than truncates.
Namespace extensions
Public Module _size
    '''<summary>
    ''' Сравнение по ширине
    ''' </summary>
    '''<returns>-1 если x имеет меньшую ширину, 1 если наоборот, 0 если одинаковая</returns>
    Public Function compare_sizes(ByVal x As Drawing.Size, ByVal y As Drawing.Size) As Integer
        ' Compares widths only, so try_get_max below picks the widest size, not the largest area.
        Return x.Width.CompareTo(y.Width)
    End Function

    '''<summary>
    ''' Сравнение по площади
    ''' </summary>
    '''<returns>-1 если x имеет меньшую площадь, 1 если наоборот, 0 если одинаковая</returns>
    <System.Runtime.CompilerServices.Extension()> Public Function compare_square(ByVal x As Drawing.Size, ByVal y As Drawing.Size) As Integer
        Return (x.Width * x.Height).CompareTo(y.Width * y.Height)
    End Function

    '''<summary>
    ''' Сравнение по обеим сторонам/ширине и высоте
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function compare_sides(ByVal x As Drawing.Size, ByVal y As Drawing.Size) As Integer
        ' Returns 1 whenever either side is larger: 10x5 against 8x7 gives w = 1 and h = -1, and
        ' Max returns 1. A result of -1 needs no larger side and at least one smaller.
        Dim w As Integer = x.Width.CompareTo(y.Width)
        Dim h As Integer = x.Height.CompareTo(y.Height)

        If w = 0 Then Return h
        If h = 0 Then Return w
        Return Math.Max(w, h)
    End Function

    '''<summary>
    ''' Возвращает размер изображения для масштабирования с его максимальной стороной или шириной(max_side_or_width) и высотой(max_height),
    ''' Если высота = 0, то max_side_or_width - является также максимальной стороной изображения
    '''</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function get_size_to_resample(ByVal bmp As Drawing.Size, ByVal max_side_or_width As Int32, Optional ByVal max_height As Int32 = 0) As Drawing.Size
        ' Shortcut when the box has the image's aspect ratio to three decimals: 1920x1080 into
        ' 640x360 returns exactly 640x360, and an image no wider than the box is returned
        ' unchanged.
        If max_height > 0 AndAlso Math.Round(max_side_or_width / max_height, 3) = Math.Round(bmp.Width / bmp.Height, 3) Then
            If max_side_or_width < bmp.Width Then
                Return New Drawing.Size(max_side_or_width, max_height)
            Else
                Return bmp
            End If
        Else
            ' Otherwise the factor is the smaller of the width and height ratios, with
            ' max_side_or_width standing in for the height when max_height is 0: 1000x500 into 400
            ' gives min(0.4, 0.8) = 0.4, i.e. 400x200.
            Dim by_width As Double = max_side_or_width / bmp.Width
            If max_height = 0 Then
                by_width = Math.Min(by_width, max_side_or_width / bmp.Height)
            Else
                by_width = Math.Min(by_width, max_height / bmp.Height)
            End If

            ' Capped at 1, so this path never enlarges.
            by_width = Math.Min(by_width, 1)

            Return New Drawing.Size(bmp.Width * by_width, bmp.Height * by_width)
        End If
    End Function

    '''<summary>
    ''' Возвращает размер изображения для масштабирования с его максимальной стороной или шириной(max_side_or_width) и высотой(max_height),
    ''' Если высота = 0, то max_side_or_width - является также максимальной стороной изображения
    '''</summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function get_size_to_upsample(ByVal bmp As Drawing.Size, ByVal max_side As Int32, Optional ByVal max_height As Int32 = 0) As Drawing.Size
        ' Same factor without the cap or the aspect shortcut, so it can enlarge: 200x100 with
        ' max_side 400 gives min(2, 4) = 2, i.e. 400x200.
        Dim by_side As Double = max_side / bmp.Width
        If max_height = 0 Then
            by_side = Math.Min(by_side, max_side / bmp.Height)
        Else
            by_side = Math.Min(by_side, max_height / bmp.Height)
        End If

        Return New Drawing.Size(bmp.Width * by_side, bmp.Height * by_side)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function try_get_max(ByVal coll As Collections.Generic.IEnumerable(Of Drawing.Size), ByRef size As Drawing.Size) As Boolean
        ' An empty sequence returns False and leaves size untouched; the strict comparison keeps
        ' the first of several equally wide sizes. Count and First each enumerate the sequence.
        If coll.Count = 0 Then Return False
        Dim res As Drawing.Size = coll.First

        For Each sz As Drawing.Size In coll
            If compare_sizes(sz, res) > 0 Then res = sz
        Next

        size = res
        Return True
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function rotate(ByVal source As Drawing.Size) As Drawing.Size
        Return New Drawing.Size(source.Height, source.Width)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function multiply(ByVal source As Drawing.Size, ByVal factor As Single) As Drawing.Size
        ' Each product is rounded back to Integer: 3x3 times 1.5 gives 4.5, which rounds to even,
        ' so 4x4.
        Return New Drawing.Size(source.Width * factor, source.Height * factor)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function multiply(ByVal source As Drawing.Size, ByVal factor As Drawing.SizeF) As Drawing.Size
        Return New Drawing.Size(source.Width * factor.Width, source.Height * factor.Height)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function multiply(ByVal source As Drawing.SizeF, ByVal factor As Single) As Drawing.SizeF
        Return New Drawing.SizeF(source.Width * factor, source.Height * factor)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function multiply(ByVal source As Drawing.SizeF, ByVal factor As Drawing.SizeF) As Drawing.SizeF
        Return New Drawing.SizeF(source.Width * factor.Width, source.Height * factor.Height)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub scale(ByRef source As Drawing.Size, ByVal factor As Drawing.SizeF)
        ' Writes the product back through ByRef, unlike multiply, which returns a new value.
        source = multiply(source, factor)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub scale(ByRef source As Drawing.SizeF, ByVal factor As Drawing.SizeF)
        source = multiply(source, factor)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function divide(ByVal source As Drawing.Size, ByVal factor As Single) As Drawing.Size
        Return New Drawing.Size(source.Width / factor, source.Height / factor)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function divide(ByVal source As Drawing.Size, ByVal factor As Drawing.SizeF) As Drawing.Size
        Return New Drawing.Size(source.Width / factor.Width, source.Height / factor.Height)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function get_max(ByVal size1 As Drawing.Size, ByVal size2 As Drawing.Size) As Drawing.Size
        ' size1 is a ByVal copy, so the caller's value is unchanged; the result takes the larger
        ' width and the larger height independently.
        If size1.Width < size2.Width Then size1.Width = size2.Width
        If size1.Height < size2.Height Then size1.Height = size2.Height

        Return size1
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function get_min(ByVal size1 As Drawing.Size, ByVal size2 As Drawing.Size) As Drawing.Size
        If size1.Width > size2.Width Then size1.Width = size2.Width
        If size1.Height > size2.Height Then size1.Height = size2.Height

        Return size1
    End Function

    ''' <summary>
    ''' Берет max ширину и max высоту
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub union(ByRef size1 As Drawing.Size, ByVal size2 As Drawing.Size)
        ' ByRef counterpart of get_max: size1 is overwritten with the component-wise maximum.
        size1 = get_max(size1, size2)
    End Sub

    '''<summary>
    ''' Выравнивание по алгоритму (как у лейбла)
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function get_aligned_location(ByVal content_size As Size, _
                                     ByVal place As Rectangle, _
                                     ByVal align As ContentAlignment) As Point
        Dim res As New Point()

        ' Alignment is tested as a bit mask per column and per row. MiddleRight with place (10,
        ' 20, 100, 50) and content 30x10 gives X = 110 - 30 = 80 and Y = 20 + 40\2 = 40. Content
        ' larger than place yields a position before the left or top edge.
        If (align And (ContentAlignment.TopCenter Or ContentAlignment.MiddleCenter Or ContentAlignment.BottomCenter)) <> 0 Then
            res.X = place.Left + (place.Width - content_size.Width) \ 2
        ElseIf (align And (ContentAlignment.TopRight Or ContentAlignment.MiddleRight Or ContentAlignment.BottomRight)) <> 0 Then
            res.X = place.Right - content_size.Width
        Else
            res.X = place.Left
        End If

        If (align And (ContentAlignment.MiddleLeft Or ContentAlignment.MiddleCenter Or ContentAlignment.MiddleRight)) <> 0 Then
            res.Y = place.Top + (place.Height - content_size.Height) \ 2
        ElseIf (align And (ContentAlignment.BottomLeft Or ContentAlignment.BottomCenter Or ContentAlignment.BottomRight)) <> 0 Then
            res.Y = place.Bottom - content_size.Height
        Else
            res.Y = place.Top
        End If

        Return res
    End Function
End Module
End Namespace
