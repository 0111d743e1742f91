''' <summary>
''' Colour helpers in hue, lightness and saturation: a colour is made lighter or darker by scaling
''' its lightness, keeping its hue and saturation.
''' </summary>
Public Class HLSRGB

    ''' <summary>Lightness times sFactor, at most 1: a factor of 2 doubles it.</summary>
    Public Shared Function LightenColor(ByVal oColor As Color, ByVal sFactor As Single) As Color
        Return FromHLS(oColor.A, oColor.GetHue, Math.Min(1, oColor.GetBrightness * sFactor), oColor.GetSaturation)
    End Function

    ''' <summary>Lightness times sFactor: 0.95 makes it 5% darker.</summary>
    Public Shared Function DarkenColor(ByVal oColor As Color, ByVal sFactor As Single) As Color
        Return FromHLS(oColor.A, oColor.GetHue, Math.Max(0, oColor.GetBrightness * sFactor), oColor.GetSaturation)
    End Function

    Private Shared Function FromHLS(ByVal iAlpha As Integer, ByVal sHue As Single, ByVal sLightness As Single, ByVal sSaturation As Single) As Color
        Dim q As Single = If(sLightness < 0.5, sLightness * (1 + sSaturation), sLightness + sSaturation - sLightness * sSaturation)
        Dim p As Single = 2 * sLightness - q
        Dim h As Single = sHue / 360
        Return Color.FromArgb(iAlpha, ToByte(p, q, h + 1 / 3), ToByte(p, q, h), ToByte(p, q, h - 1 / 3))
    End Function

    Private Shared Function ToByte(ByVal p As Single, ByVal q As Single, ByVal t As Single) As Integer
        If t < 0 Then t += 1
        If t > 1 Then t -= 1
        Dim v As Single
        If t < 1 / 6 Then
            v = p + (q - p) * 6 * t
        ElseIf t < 1 / 2 Then
            v = q
        ElseIf t < 2 / 3 Then
            v = p + (q - p) * (2 / 3 - t) * 6
        Else
            v = p
        End If
        Return CInt(Math.Round(v * 255))
    End Function

End Class
