Partial Public MustInherit Class VeltaNoDrawingObject

    ''' <summary>
    ''' The shape of the drawing object in its own coordinates, scaled by ZoomRatio. DrawingPath
    ''' caches it at unit scale.
    ''' </summary>
    Protected MustOverride Function GetDrawingPath(Optional ByVal ZoomRatio As Single = 1) As Drawing2D.GraphicsPath

    ''' <summary>
    ''' Indexing a drawing object with (ZoomRatio, Context) gives its line pen, as
    ''' LinePen(ZoomRatio, Context); with a root element it still gives the displayed position.
    ''' </summary>
    Default Public Overloads ReadOnly Property DisplayedPosition(ByVal ZoomRatio As Single, ByVal Context As VeltaNoDictionary) As Pen
        Get
            Return LinePen(ZoomRatio, Context)
        End Get
    End Property

    ''' <summary>The line pen, as LinePen.</summary>
    Public ReadOnly Property Pen(Optional ByVal ZoomRatio As Single = 1, Optional ByVal Context As VeltaNoDictionary = Nothing) As Pen
        Get
            Return LinePen(ZoomRatio, Context)
        End Get
    End Property

    ''' <summary>The line pen, as LinePen.</summary>
    Public ReadOnly Property DrawingPen(Optional ByVal ZoomRatio As Single = 1, Optional ByVal Context As VeltaNoDictionary = Nothing) As Pen
        Get
            Return LinePen(ZoomRatio, Context)
        End Get
    End Property

    ''' <summary>The line width, as LineWidth.</summary>
    Public ReadOnly Property LineThickness As Integer
        Get
            Return LineWidth
        End Get
    End Property

End Class
