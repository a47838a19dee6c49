' Rectangle helpers for Win32 interop and layout arithmetic. API_RECT and _RECT store left, top,
' right and bottom edges in sequential layout and convert implicitly to and from
' Drawing.Rectangle, which stores position plus width and height, so each conversion turns edges
' into sizes or back. API_RECT keeps its edges private behind properties, including X and Y
' setters that move the whole rectangle, while _RECT exposes them as public fields. The extension
' methods work on Drawing.Rectangle: finding the centre, rotating about it, growing on all sides,
' rounding floats, measuring overlap, cutting one rectangle out of a set and fitting one rectangle
' inside another.
Namespace extensions
Public Module _rectangle
    ''' <summary>
    ''' Sequential layout keeps the four edges in declaration order, matching the Win32 RECT, so the
    ''' structure can be marshalled to native calls; reordering the fields would break that.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)> _
        Public Structure API_RECT
        Private _Left As Integer
        Private _Top As Integer
        Private _Right As Integer
        Private _Bottom As Integer

        Public Sub New(ByVal Rectangle As Drawing.Rectangle)
            Me.New(Rectangle.Left, Rectangle.Top, Rectangle.Right, Rectangle.Bottom)
        End Sub


        Public Sub New(ByVal Left As Integer, ByVal Top As Integer, ByVal Right As Integer, ByVal Bottom As Integer)
            _Left = Left
            _Top = Top
            _Right = Right
            _Bottom = Bottom
        End Sub


        ''' <summary>
        ''' Setting X moves the whole rectangle, shifting Right by the same amount so width is kept:
        ''' Left 10, Right 50, then X = 20 gives Right 60. The Left setter below moves only that
        ''' edge and changes the width instead.
        ''' </summary>
        Public Property X() As Integer
            Get
                Return _Left
            End Get
            Set(ByVal value As Integer)
                _Right = _Right - _Left + value
                _Left = value
            End Set
        End Property


        ''' <summary>
        ''' Same as X for the vertical axis: Bottom shifts with Top so height is kept.
        ''' </summary>
        Public Property Y() As Integer
            Get
                Return _Top
            End Get
            Set(ByVal value As Integer)
                _Bottom = _Bottom - _Top + value
                _Top = value
            End Set
        End Property


        Public Property Left() As Integer
            Get
                Return _Left
            End Get
            Set(ByVal value As Integer)
                _Left = value
            End Set
        End Property


        Public Property Top() As Integer
            Get
                Return _Top
            End Get
            Set(ByVal value As Integer)
                _Top = value
            End Set
        End Property


        Public Property Right() As Integer
            Get
                Return _Right
            End Get
            Set(ByVal value As Integer)
                _Right = value
            End Set
        End Property


        Public Property Bottom() As Integer
            Get
                Return _Bottom
            End Get
            Set(ByVal value As Integer)
                _Bottom = value
            End Set
        End Property


        ''' <summary>
        ''' Setting Height keeps Top and moves Bottom; Width does the same with Left and Right.
        ''' </summary>
        Public Property Height() As Integer
            Get
                Return _Bottom - _Top
            End Get
            Set(ByVal value As Integer)
                _Bottom = value + _Top
            End Set
        End Property


        Public Property Width() As Integer
            Get
                Return _Right - _Left
            End Get
            Set(ByVal value As Integer)
                _Right = value + _Left
            End Set
        End Property

        ''' <summary>
        ''' Right and Bottom are shifted while Left and Top still hold the old values; assigning
        ''' Left and Top first would make the size come out wrong.
        ''' </summary>
        Public Property Location() As Drawing.Point
            Get
                Return New Drawing.Point(Left, Top)
            End Get
            Set(ByVal value As Drawing.Point)
                _Right = _Right - _Left + value.X
                _Bottom = _Bottom - _Top + value.Y
                _Left = value.X
                _Top = value.Y
            End Set
        End Property


        Public Property Size() As Drawing.Size
            Get
                Return New Drawing.Size(Width, Height)
            End Get
            Set(ByVal value As Drawing.Size)
                _Right = value.Width + _Left
                _Bottom = value.Height + _Top
            End Set
        End Property


        ''' <summary>
        ''' Turns edges into width and height: Left 10, Top 20, Right 50, Bottom 80 becomes X 10, Y
        ''' 20, width 40, height 60. The reverse operator below turns width and height back into
        ''' edges.
        ''' </summary>
        Public Overloads Shared Widening Operator CType(ByVal Rectangle As API_RECT) As Drawing.Rectangle
            Return New Drawing.Rectangle(Rectangle.Left, Rectangle.Top, Rectangle.Width, Rectangle.Height)
        End Operator


        Public Overloads Shared Widening Operator CType(ByVal Rectangle As Drawing.Rectangle) As API_RECT
            Return New API_RECT(Rectangle.Left, Rectangle.Top, Rectangle.Right, Rectangle.Bottom)
        End Operator


        Public Overloads Shared Operator =(ByVal Rectangle1 As API_RECT, ByVal Rectangle2 As API_RECT) As Boolean
            Return Rectangle1.Equals(Rectangle2)
        End Operator


        Public Overloads Shared Operator <>(ByVal Rectangle1 As API_RECT, ByVal Rectangle2 As API_RECT) As Boolean
            Return Not Rectangle1.Equals(Rectangle2)
        End Operator


        Public Overrides Function ToString() As String
            Return "{Left: " & _Left & "; top: " & _Top & "; Right: " & _Right & "; Bottom: " & _Bottom & "}"
        End Function


        Public Overloads Function Equals(ByVal Rectangle As API_RECT) As Boolean
            Return Rectangle.Left = _Left AndAlso Rectangle.Top = _Top AndAlso Rectangle.Right = _Right AndAlso Rectangle.Bottom = _Bottom
        End Function


        ''' <summary>
        ''' Also accepts a Drawing.Rectangle by converting it to edges, so an API_RECT can equal
        ''' one; any other object, including Nothing, gives False.
        ''' </summary>
        Public Overloads Overrides Function Equals(ByVal [Object] As Object) As Boolean
            If TypeOf [Object] Is API_RECT Then
                Return Equals(CType([Object], API_RECT))
            ElseIf TypeOf [Object] Is Drawing.Rectangle Then
                Return Equals(New API_RECT(CType([Object], Drawing.Rectangle)))
            End If

            Return False
        End Function

    End Structure

    ''' <summary>
    ''' Same sequential RECT layout as API_RECT, but with public fields that can be set directly or
    ''' passed ByRef.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)> _
    Public Structure _RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer

        Public Property Height() As Integer
            Get
                Return Bottom - Top
            End Get
            Set(ByVal value As Integer)
                Bottom = value + Top
            End Set
        End Property

        Public Property Width() As Integer
            Get
                Return Right - Left
            End Get
            Set(ByVal value As Integer)
                Right = value + Left
            End Set
        End Property

        ''' <summary>
        ''' As in API_RECT, Right and Bottom must be shifted before Left and Top take the new
        ''' values.
        ''' </summary>
        Public Property Location() As Drawing.Point
            Get
                Return New Drawing.Point(Left, Top)
            End Get
            Set(ByVal value As Drawing.Point)
                Right = Right - Left + value.X
                Bottom = Bottom - Top + value.Y
                Left = value.X
                Top = value.Y
            End Set
        End Property

        Public Property Size() As Drawing.Size
            Get
                Return New Drawing.Size(Width, Height)
            End Get
            Set(ByVal value As Drawing.Size)
                Right = value.Width + Left
                Bottom = value.Height + Top
            End Set
        End Property

        Public Sub New(ByVal Rectangle As Drawing.Rectangle)
            Me.New(Rectangle.Left, Rectangle.Top, Rectangle.Right, Rectangle.Bottom)
        End Sub


        Public Sub New(ByVal Left As Integer, ByVal Top As Integer, ByVal Right As Integer, ByVal Bottom As Integer)
            Me.Left = Left
            Me.Top = Top
            Me.Right = Right
            Me.Bottom = Bottom
        End Sub

        Public Overloads Shared Widening Operator CType(ByVal Rectangle As _RECT) As Drawing.Rectangle
            Return New Drawing.Rectangle(Rectangle.Left, Rectangle.Top, Rectangle.Width, Rectangle.Height)
        End Operator


        Public Overloads Shared Widening Operator CType(ByVal Rectangle As Drawing.Rectangle) As _RECT
            Return New _RECT(Rectangle.Left, Rectangle.Top, Rectangle.Right, Rectangle.Bottom)
        End Operator


        Public Overloads Shared Operator =(ByVal Rectangle1 As _RECT, ByVal Rectangle2 As _RECT) As Boolean
            Return Rectangle1.Equals(Rectangle2)
        End Operator


        Public Overloads Shared Operator <>(ByVal Rectangle1 As _RECT, ByVal Rectangle2 As _RECT) As Boolean
            Return Not Rectangle1.Equals(Rectangle2)
        End Operator


        Public Overrides Function ToString() As String
            Return "{Left: " & Left & "; Top: " & Top & "; Right: " & Right & "; Bottom: " & Bottom & "}"
        End Function


        Public Overloads Function Equals(ByVal Rectangle As _RECT) As Boolean
            Return Rectangle.Left = Left AndAlso Rectangle.Top = Top AndAlso Rectangle.Right = Right AndAlso Rectangle.Bottom = Bottom
        End Function


        Public Overloads Overrides Function Equals(ByVal [Object] As Object) As Boolean
            If TypeOf [Object] Is _RECT Then
                Return Equals(CType([Object], _RECT))
            ElseIf TypeOf [Object] Is Drawing.Rectangle Then
                Return Equals(New _RECT(CType([Object], Drawing.Rectangle)))
            End If

            Return False
        End Function

        ''' <summary>
        ''' Gives the same result as the widening conversion to Drawing.Rectangle.
        ''' </summary>
        Public Function to_ractangle() As Drawing.Rectangle
            Return New Drawing.Rectangle(Left, Top, Width, Height)
        End Function

    End Structure

    ''' <summary>
    ''' Integer division truncates, so a width of 5 at X 0 gives a centre X of 2; get_center below
    ''' computes the same point.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function GetCenter(ByVal RC As Drawing.Rectangle) As System.Drawing.Point
        Return New Drawing.Point(RC.Left + RC.Width \ 2, RC.Top + RC.Height \ 2)
    End Function

    ''' <summary>
    ''' Swaps width and height around the centre: (0, 0, 100, 40) gives val 30 and (30, -30, 40,
    ''' 100), both centred on (50, 20). When width and height differ by an odd amount, integer
    ''' division can shift the centre by one pixel.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function rotate(ByVal RC As Drawing.Rectangle) As Drawing.Rectangle
        Dim val As Integer = (RC.Width - RC.Height) \ 2
        Return New Drawing.Rectangle(RC.X + val, RC.Y - val, RC.Height, RC.Width)
    End Function


    <System.Runtime.CompilerServices.Extension()> Public Function get_center(ByVal RC As Drawing.Rectangle) As Drawing.Point
        Return New Drawing.Point(RC.Left + RC.Width \ 2, RC.Top + RC.Height \ 2)
    End Function

    ''' <summary>
    ''' Grows the caller's rectangle in place by all on every side, so (10, 10, 20, 20) with 5
    ''' becomes (5, 5, 30, 30); a negative value shrinks it.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Sub padding(ByRef RC As Drawing.Rectangle, ByVal all As Integer)
        RC.X -= all
        RC.Y -= all
        RC.Width += all + all
        RC.Height += all + all
    End Sub

    ''' <summary>
    ''' CInt rounds left, top, width and height each on its own, with halves going to the even
    ''' integer, so the right edge can drift: left 1.5 and width 1.5 both become 2, putting the
    ''' right edge at 4 where it was 3.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function to_integer(ByVal RC As Drawing.RectangleF) As Drawing.Rectangle
        Return New Drawing.Rectangle(CInt(RC.Left), CInt(RC.Top), CInt(RC.Width), CInt(RC.Height))
    End Function

    <System.Runtime.CompilerServices.Extension()> Public Function to_float(ByVal RC As Drawing.Rectangle) As Drawing.RectangleF
        Return New Drawing.RectangleF(RC.Left, RC.Top, RC.Width, RC.Height)
    End Function

    ''' <summary>
    ''' True when any of the four values lies more than 0.002 from its rounded integer, so float
    ''' noise such as 10.001 counts as whole while 10.01 does not.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function has_floats(ByVal RC As Drawing.RectangleF) As Boolean
        Return Math.Abs(RC.Left - CInt(RC.Left)) > 0.002 OrElse Math.Abs(RC.Top - CInt(RC.Top)) > 0.002 OrElse Math.Abs(RC.Width - CInt(RC.Width)) > 0.002 OrElse Math.Abs(RC.Height - CInt(RC.Height)) > 0.002
    End Function

    ''' <summary>
    ''' Returns a fraction from 0 to 1, not a percent: who (0, 0, 10, 10) and whom (5, 0, 10, 10)
    ''' share 50 of who's 100, giving 0.5. No overlap leaves an empty intersection and 0; / divides
    ''' as Double, so a who of zero area gives NaN.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function percent_overlay(ByVal who As Drawing.Rectangle, ByVal whom As Drawing.Rectangle) As Single
        Dim rr As Drawing.Rectangle = who
        rr.Intersect(whom)
        Return CSng(rr.square / who.square)
    End Function

    <System.Runtime.CompilerServices.Extension()> Public Function square(ByVal who As Drawing.Rectangle) As Integer
        Return who.Width * who.Height
    End Function

    ''' <summary>
    ''' Replaces the array with the parts of each rectangle that lie outside rect: rectangles that
    ''' miss rect are kept whole and one wholly inside adds nothing. Removing (3, 3, 4, 4) from (0,
    ''' 0, 10, 10) leaves (0, 0, 10, 3), (0, 7, 10, 3), (0, 3, 3, 4) and (7, 3, 3, 4).
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Sub remove(ByRef from As Drawing.Rectangle(), ByVal rect As Drawing.Rectangle)
        Dim ret As New List(Of Drawing.Rectangle)
        For Each rr As Drawing.Rectangle In from
            If rr.IntersectsWith(rect) Then
                ' The top and bottom bands span rr's full width. The side bands below use only
                ' the rows rr and rect share, so the corners are not produced twice.
                If rr.Y < rect.Y Then ret.Add(New Drawing.Rectangle(rr.X, rr.Y, rr.Width, rect.Y - rr.Y))
                If rr.Bottom > rect.Bottom Then ret.Add(New Drawing.Rectangle(rr.X, rect.Bottom, rr.Width, rr.Bottom - rect.Bottom))
                If rr.X < rect.X Then ret.Add(New Drawing.Rectangle(rr.X, Math.Max(rr.Y, rect.Y), rect.X - rr.X, Math.Min(rr.Bottom, rect.Bottom) - Math.Max(rr.Y, rect.Y)))
                If rr.Right > rect.Right Then ret.Add(New Drawing.Rectangle(rect.Right, Math.Max(rr.Y, rect.Y), rr.Right - rect.Right, Math.Min(rr.Bottom, rect.Bottom) - Math.Max(rr.Y, rect.Y)))
            Else
                ret.Add(rr)
            End If
        Next
        from = ret.ToArray
    End Sub

    ''' <summary>
    ''' Fits rc inside rect axis by axis on a copy: a side larger than rect is cut to rect's size
    ''' and aligned to its start, an overhang past the far edge shifts rc back, and a start before
    ''' rect shifts it forward. In (0, 0, 100, 100), rc (90, 0, 20, 10) moves to X 80.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function place_to_rect(ByVal rc As Drawing.Rectangle, ByVal rect As Drawing.Rectangle) As Drawing.Rectangle
        If rc.Width > rect.Width Then
            rc.Width = rect.Width
            rc.X = rect.X
        ElseIf rc.Right > rect.Right Then
            rc.X = rect.Right - rc.Width
        ElseIf rc.X < rect.X Then
            rc.X = rect.X
        End If
        If rc.Height > rect.Height Then
            rc.Height = rect.Height
            rc.Y = rect.Y
        ElseIf rc.Bottom > rect.Bottom Then
            rc.Y = rect.Bottom - rc.Height
        ElseIf rc.Y < rect.Y Then
            rc.Y = rect.Y
        End If
        Return rc
    End Function

End Module
End Namespace
