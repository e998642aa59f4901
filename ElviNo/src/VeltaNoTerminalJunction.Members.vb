Partial Public Class VeltaNoTerminalJunction

    ''' <summary>
    ''' The side Port is on, as GetSidePort gives it (inverted sides of the strip included): B when
    ''' GetSidePort(B) is Port, A otherwise.
    ''' </summary>
    Public Function GetSideFromPort(ByVal Port As VeltaNoConnectionPort) As VeltaNoTerminalStrip.Sides
        If Port IsNot Nothing AndAlso GetSidePort(VeltaNoTerminalStrip.Sides.B) Is Port Then Return VeltaNoTerminalStrip.Sides.B
        Return VeltaNoTerminalStrip.Sides.A
    End Function

End Class
