' Scales a Windows Forms Padding per axis, left and right by the horizontal factor and top and
' bottom by the vertical one, with CInt rounding halves to even, so Left 5 at 1.5 becomes 8.
' multiply returns a new value; scale overwrites the caller's variable through ByRef.
Namespace extensions
Public Module _padding
    <System.Runtime.CompilerServices.Extension()> Public Function multiply(ByRef padding As Windows.Forms.Padding, ByVal factor As SizeF) As Windows.Forms.Padding
        Return New Windows.Forms.Padding(CInt(padding.Left * factor.Width), CInt(padding.Top * factor.Height), CInt(padding.Right * factor.Width), CInt(padding.Bottom * factor.Height))
    End Function

    <System.Runtime.CompilerServices.Extension()> Public Function multiply(ByRef padding As Windows.Forms.Padding, ByVal scale_x As Single, ByVal scale_y As Single) As Windows.Forms.Padding
        Return New Windows.Forms.Padding(CInt(padding.Left * scale_x), CInt(padding.Top * scale_y), CInt(padding.Right * scale_x), CInt(padding.Bottom * scale_y))
    End Function

    <System.Runtime.CompilerServices.Extension()> Public Sub scale(ByRef source As Windows.Forms.Padding, ByVal factor As SizeF)
        source = source.multiply(factor)
    End Sub
End Module
End Namespace
