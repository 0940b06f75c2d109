Imports System.Drawing
Module DWMActive


    ''' <summary>
    ''' Does nothing when composition is off. An intensity of 75 gives saturation 0.75, and alpha is
    ''' forced to 255.
    ''' </summary>
    Public Sub SetDwmColor(ByVal newColor As Color)

        Dim param As WinAPI.DWM_COLORIZATION_PARAMS
        Dim col As Color

        ' /// Is DWM composition active? (Aero enabled)
        If WinAPI.DwmIsCompositionEnabled() = True Then
            ' /// Get the DWM parameters.
            WinAPI.DwmGetColorizationParameters(param)

            ' /// Change the color to our color and let the function
            ' /// determine the other shades of this color
            col = RGBHSL.SetSaturation(Color.FromArgb(255, newColor.R, newColor.G, newColor.B), Main.intensity / 100)
            ' Only the first colour changes; the other fields keep the values just read.
            param.Color1 = col.ToArgb()

            ' /// Set the DWM parameters to activate this now.
            WinAPI.DwmSetColorizationParameters(param, 0)
        End If

    End Sub


End Module
