Partial Public Class VeltaNoTerminalStrip

    ''' <summary>
    ''' When True (the default), the terminal views highlight the ports of terminal junctions that
    ''' are neither shown on the schematics nor connected on their side. Shared by every view.
    ''' </summary>
    Public Shared Property HighlightUnrepresentedTerminalConnectionPorts As Boolean = True

End Class
