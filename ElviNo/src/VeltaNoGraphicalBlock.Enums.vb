Partial Public Class VeltaNoGraphicalBlock

    ''' <summary>
    ''' The direction in which a block (list header, layout block) grows ("Direction" property).
    ''' </summary>
    Public Enum ExpandDirections
        Up
        Down
        Left
        Right
    End Enum

End Class
