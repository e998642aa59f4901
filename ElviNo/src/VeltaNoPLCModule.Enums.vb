Partial Public Class VeltaNoPLCModule

    ''' <summary>
    ''' Number of generated blocks per module. The value is the number the IOs are divided by;
    ''' None/Undefined means the selector was cancelled, Custom that the user picks the channels.
    ''' </summary>
    Public Enum BlocksPerModule
        Custom = -1
        None = 0
        One = 1
        Two = 2
        Four = 4
        Undefined = None
    End Enum

End Class
