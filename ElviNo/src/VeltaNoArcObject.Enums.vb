Partial Public Class VeltaNoArcObject

    ''' <summary>
    ''' Result of the arc computation from three points: an arc, or a straight line when the
    ''' points are aligned.
    ''' </summary>
    Public Enum ArcCalculationResult
        Arc
        Line
    End Enum

End Class
