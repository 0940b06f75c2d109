Imports System.Drawing
Imports AWWin7
Imports Xunit

Public Class RGBHSLTests

    <Fact>
    Public Sub SetSaturationKeepsHueLightnessAndAlpha()
        Dim result As Color = RGBHSL.SetSaturation(Color.FromArgb(255, 200, 100, 50), 0.75)
        ' Lightness is 125/255 and hue 20°, so q ≈ 0.858 and p ≈ 0.123, giving red 219, green 94
        ' and blue 31.
        Assert.Equal(Color.FromArgb(255, 219, 94, 31), result)

        ' With saturation 0, p equals q, so all three channels are 125.
        Assert.Equal(Color.FromArgb(255, 125, 125, 125), RGBHSL.SetSaturation(Color.FromArgb(255, 200, 100, 50), 0))

        Assert.Equal(128, RGBHSL.SetSaturation(Color.FromArgb(128, 10, 200, 90), 0.5).A)
    End Sub

End Class
