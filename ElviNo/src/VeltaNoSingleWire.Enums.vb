Partial Public Class VeltaNoSingleWire

    ''' <summary>
    ''' The two ends of a wire.
    ''' </summary>
    Public Enum Sides
        Source
        Destination
    End Enum

End Class
