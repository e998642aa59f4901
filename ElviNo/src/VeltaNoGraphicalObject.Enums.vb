Partial Public Class VeltaNoGraphicalObject

    ''' <summary>
    ''' How much of an object lies inside a selection rectangle.
    ''' </summary>
    Public Enum SelectionAreaResults
        None
        [Partial]
        Complete
    End Enum

    ''' <summary>
    ''' How a connection keeps its segments horizontal and vertical. Off is another name of None.
    ''' </summary>
    Public Enum OrthogonalModes
        None = 0
        Full = 1
        [Partial] = 2
        RoundedOrthogonal = 3
        Off = None
    End Enum

    Public Enum Orientations
        Horizontal
        Vertical
        Oblic
    End Enum

End Class
