''' <summary>
''' Colour arithmetic for the key bevels: a colour goes to hue, saturation and lightness, its
''' lightness is scaled and kept within 0..1, and it comes back to RGB.
''' </summary>
Public Class RGBHSL

    Public Shared Function ModifyBrightness(ByVal color As System.Drawing.Color, ByVal factor As Double) As System.Drawing.Color
        Dim h As Double = color.GetHue() / 360
        Dim s As Double = color.GetSaturation()
        Dim l As Double = Math.Min(1, Math.Max(0, color.GetBrightness() * factor))
        Dim q As Double
        If l < 0.5 Then q = l * (1 + s) Else q = l + s - l * s
        Dim p As Double = 2 * l - q
        ' Red, green and blue sit a third of the hue circle apart.
        Dim rgb(2) As Integer
        For i As Integer = 0 To 2
            Dim t As Double = h + (1 - i) / 3
            If t < 0 Then t += 1
            If t > 1 Then t -= 1
            Dim v As Double = p
            If t < 1 / 6 Then
                v = p + (q - p) * 6 * t
            ElseIf t < 1 / 2 Then
                v = q
            ElseIf t < 2 / 3 Then
                v = p + (q - p) * (2 / 3 - t) * 6
            End If
            rgb(i) = CInt(v * 255)
        Next
        Return System.Drawing.Color.FromArgb(color.A, rgb(0), rgb(1), rgb(2))
    End Function

End Class
