' Holds two private GraphicsPath fields for VeltaNoRevisionCloud, with no logic of their own.
Partial Public Class VeltaNoRevisionCloud

    Private _OuterDrawingPath As Drawing2D.GraphicsPath
    Private _CashedClipPath As Drawing2D.GraphicsPath

End Class
