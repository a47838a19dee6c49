' Small helpers for Int32, UInt32 and Byte: swapping, greatest common divisor, fixed-width hex
' text, random ranges, 16-bit halves, array overlap and inclusive range checks.
Imports System.Runtime.InteropServices

Namespace extensions
Public Module _integer
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub swap(ByRef a As Int32, ByRef b As Int32)
        Dim c As Int32 = a
        a = b : b = c
    End Sub

    ''' <summary>
    ''' НОД
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function NOD(ByVal n As Int32, ByVal m As Int32) As Integer
        ' Euclid's algorithm: take the remainder, then XOR-swap n and m. NOD(12, 8) goes to (8,
        ' 4), then (4, 0), and returns 4; NOD(n, 0) returns n.
        While m <> 0
            n = n Mod m
            n = n Xor m     'swap
            m = n Xor m
            n = n Xor m
        End While

        Return n
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function to_hex(ByVal X As UInt32) As String
        ' Hex gives at most 8 digits for a UInt32, so the padding count is never negative: 255
        ' becomes 000000FF.
        Dim s As String = Hex(X)
        Return StrDup(8 - s.Length, "0") + s
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function to_hex(ByVal X As Byte) As String
        Dim s As String = Hex(X)
        If s.Length = 1 Then Return "0" + s
        Return s
    End Function

    '''<summary>
    ''' Задает случайное целое число, расположенное в указанном пределе.
    ''' </summary>
    ''' <param name="min">Задает нижний предел, включая это значение.</param>
    ''' <param name="max">Задает верхний предел, включая это значение.</param>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function int_rnd(ByVal min As Int32, ByVal max As Int32) As Int32
        ' Rnd is in [0, 1), so the floor lies in 0..max-min and the result in min..max: for 1 and
        ' 6, 0..5 is shifted to 1..6.
        Return CInt(Math.Floor((max - min + 1) * Rnd())) + min
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function hi_short(ByVal [int] As Int32) As Int16
        ' Takes bytes 0-1 of BitConverter.GetBytes; on a little-endian machine these are the
        ' low-order 16 bits, while offset 2, used in lo_short and lo_ushort, gives the high-order
        ' ones.
        Return BitConverter.ToInt16(BitConverter.GetBytes([int]), 0)
    End Function

    <Runtime.CompilerServices.Extension()> _
    Public Function lo_short(ByVal [int] As Int32) As Int16
        Return BitConverter.ToInt16(BitConverter.GetBytes([int]), 2)
    End Function

    <Runtime.CompilerServices.Extension()> _
    Public Function hi_ushort(ByVal [int] As Int32) As UInt16
        Return BitConverter.ToUInt16(BitConverter.GetBytes([int]), 0)
    End Function

    <Runtime.CompilerServices.Extension()> _
    Public Function lo_ushort(ByVal [int] As Int32) As UInt16
        Return BitConverter.ToUInt16(BitConverter.GetBytes([int]), 2)
    End Function

    <Runtime.CompilerServices.Extension()> _
    Public Function is_intersect_with(ByVal array1 As Int32(), ByVal array2 As Int32()) As Boolean
        ' Iterates the longer array and linearly searches the shorter one; an empty array on
        ' either side gives False.
        If array2.Length > array1.Length Then
            For Each i In array2
                If array1.Contains(i) Then Return True
            Next
        Else
            For Each i In array1
                If array2.Contains(i) Then Return True
            Next
        End If

        Return False
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function is_in(ByVal a As Integer, ByVal min As Integer, ByVal max As Integer) As Boolean
        Return a >= min AndAlso a <= max
    End Function
End Module
End Namespace
