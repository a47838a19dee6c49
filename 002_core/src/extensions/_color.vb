Imports System.Drawing
Namespace extensions
    Public Module _color
        ''' <summary>
        ''' смешивает цвета, имитируя прозрачность верхнего
        ''' </summary>
        ''' <param name="bottom_color">нижний цвет</param>
        ''' <param name="top_color">верхний цвет</param>
        ''' <param name="fade_byte">Если задано, получаемый цвет будет основаться на этом значении, а не на имеющемся альфа-канале. Возможные значения от 0 до 255</param>
        ''' <returns>новый цвет</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function fade(ByVal bottom_color As Color, ByVal top_color As Color, Optional ByVal fade_byte As Integer = -1) As Color
            ' A fade_byte outside 0..255, including the default -1, falls back to the top colour's
            ' alpha.
            Dim alpha As Byte
            If fade_byte >= 0 AndAlso fade_byte < 256 Then
                alpha = CByte(fade_byte)
            Else
                alpha = top_color.A
            End If
            ' Linear blend with integer division, so the result stays between the two channel
            ' values. Example: bottom 200, top 100, alpha 128 gives 200 + (-12800 \ 255) = 200 -
            ' 50 = 150.
            Dim new_red As Integer = bottom_color.R + (CInt(top_color.R) - bottom_color.R) * alpha \ 255
            Dim new_gr As Integer = bottom_color.G + (CInt(top_color.G) - bottom_color.G) * alpha \ 255
            Dim new_bl As Integer = bottom_color.B + (CInt(top_color.B) - bottom_color.B) * alpha \ 255
            ' The blended colour is always opaque.
            Return Color.FromArgb(255, new_red, new_gr, new_bl)
        End Function

        ''' <summary>
        ''' умножает каждый цвет RGB на rate
        ''' </summary>
        ''' <param name="color">исходный цвет</param>
        ''' <param name="rate">коэффициент изменения цвета</param>
        ''' <returns>новый цвет</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function multiply(ByVal color As Color, ByVal rate As Single) As Color
            ' Channels are rounded by CInt and clamped to 0..255, and alpha becomes 255. Example:
            ' 200 * 1.5 = 300 is clamped to 255.
            Return Color.FromArgb(make_byte(CInt(color.R * rate)), make_byte(CInt(color.G * rate)), make_byte(CInt(color.B * rate)))
        End Function

        ''' <summary>
        ''' увеличивает значение каждого основного цвета RGB на increase_value
        ''' </summary>
        ''' <param name="color">исходный цвет</param>
        ''' <param name="increase_value">число, на которое будут увеличиваться основные цвета</param>
        ''' <returns>новый цвет</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function increase(ByVal color As Color, ByVal increase_value As Integer) As Color
            ' A negative increase_value darkens the colour. Alpha becomes 255.
            Return Color.FromArgb(make_byte(color.R + increase_value), make_byte(color.G + increase_value), make_byte(color.B + increase_value))
        End Function

        ''' <summary>
        ''' Clamps to 0..255 so Color.FromArgb never gets an out-of-range channel.
        ''' </summary>
        Private Function make_byte(ByVal value As Integer) As Byte
            If value < 0 Then
                Return 0
            ElseIf value > 255 Then
                Return 255
            Else
                Return CByte(value)
            End If
        End Function

    End Module
End Namespace
