Partial Public Class VeltaNoGraphicalIO

    ''' <summary>
    ''' The side of an IO block a channel is drawn on. SideA/Side_A and SideB are other names of
    ''' Left and Right.
    ''' </summary>
    Public Enum ChannelSides
        Left = 0
        Right = 1
        SideA = Left
        Side_A = Left
        SideB = Right
    End Enum

End Class
