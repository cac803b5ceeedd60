Namespace Global.dxSectionTriangulator

    ''' <summary>
    ''' Screen colours of the AutoCAD Color Index (ACI) that DXF entities and layers carry.
    ''' </summary>
    Friend Module sg_helper

        ''' <summary>
        ''' 1 to 7 are the named colours, 8 and 9 greys, 10 to 249 the wheel of 24 hues, 15 degrees
        ''' apart and ten indices each: even indices full, odd ones pale, stepping darker in pairs.
        ''' 250 to 255 run from dark grey to white. Any other index gives black.
        ''' </summary>
        Friend Function getDXFcolor(ByVal colorIndex As Integer) As Color
            Select Case colorIndex
                Case 1 : Return Color.FromArgb(255, 0, 0)
                Case 2 : Return Color.FromArgb(255, 255, 0)
                Case 3 : Return Color.FromArgb(0, 255, 0)
                Case 4 : Return Color.FromArgb(0, 255, 255)
                Case 5 : Return Color.FromArgb(0, 0, 255)
                Case 6 : Return Color.FromArgb(255, 0, 255)
                Case 7 : Return Color.FromArgb(255, 255, 255)
                Case 8 : Return Color.FromArgb(128, 128, 128)
                Case 9 : Return Color.FromArgb(192, 192, 192)
                Case 10 To 249
                    Dim hue As Double = ((colorIndex - 10) \ 10) * 15
                    Dim brightness() As Double = {1, 0.8, 0.6, 0.5, 0.3}
                    Dim value As Double = brightness(((colorIndex - 10) Mod 10) \ 2)
                    Dim saturation As Double = If(colorIndex Mod 2 = 0, 1, 0.5)
                    ' Each channel follows the hue around the wheel: full within 60 degrees of its
                    ' own hue (0 red, 120 green, 240 blue), none beyond 120, a ramp in between.
                    Dim channel = Function(channelHue As Double) As Integer
                                      Dim distance As Double = Math.Abs(((hue - channelHue + 540) Mod 360) - 180)
                                      Dim share As Double = Math.Min(1, Math.Max(0, 2 - distance / 60))
                                      Return CInt(255 * value * (1 - saturation * (1 - share)))
                                  End Function
                    Return Color.FromArgb(channel(0), channel(120), channel(240))
                Case 250 To 255
                    Dim grey As Integer = Math.Min(255, 51 + (colorIndex - 250) * 41)
                    Return Color.FromArgb(grey, grey, grey)
                Case Else
                    Return Color.Black
            End Select
        End Function

    End Module

End Namespace
