Imports System.Drawing

''' <summary>
''' Conversions between red, green, blue and hue, saturation, lightness.
''' </summary>
Public Class RGBHSL

    ''' <summary>
    ''' Gives the colour with its saturation set to the given one (0 to 1); its hue, lightness and
    ''' alpha stay. Saturation 0 gives a grey of the colour's own lightness.
    ''' </summary>
    Public Shared Function SetSaturation(ByVal colour As Color, ByVal saturation As Double) As Color
        Dim hue As Double = colour.GetHue() / 360
        Dim lightness As Double = colour.GetBrightness()
        Dim q As Double

        If lightness < 0.5 Then
            q = lightness * (1 + saturation)
        Else
            q = lightness + saturation - lightness * saturation
        End If
        Dim p As Double = 2 * lightness - q

        Return Color.FromArgb(colour.A, HueToChannel(p, q, hue + 1 / 3), HueToChannel(p, q, hue), HueToChannel(p, q, hue - 1 / 3))
    End Function

    ''' <summary>
    ''' One channel, 0 to 255, at hue t (a fraction of the wheel) between the lower bound p and the
    ''' upper bound q.
    ''' </summary>
    Private Shared Function HueToChannel(ByVal p As Double, ByVal q As Double, ByVal t As Double) As Integer
        Dim value As Double

        If t < 0 Then t += 1
        If t > 1 Then t -= 1
        If t < 1 / 6 Then
            value = p + (q - p) * 6 * t
        ElseIf t < 1 / 2 Then
            value = q
        ElseIf t < 2 / 3 Then
            value = p + (q - p) * (2 / 3 - t) * 6
        Else
            value = p
        End If

        Return CInt(value * 255)
    End Function

End Class
