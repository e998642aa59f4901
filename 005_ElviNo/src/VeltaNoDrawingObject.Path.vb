Imports System.Drawing.Drawing2D

Partial Public MustInherit Class VeltaNoDrawingObject

    ''' <summary>
    ''' The shape of the drawing object in its own coordinates, scaled by ZoomRatio. DrawingPath
    ''' caches it at unit scale.
    ''' </summary>
    Protected MustOverride Function GetDrawingPath(Optional ByVal ZoomRatio As Single = 1) As GraphicsPath

End Class
