Imports System.Drawing.Drawing2D

Partial Public Class VeltaNoRevisionCloud

    Private _OuterDrawingPath As GraphicsPath
    Private _CashedClipPath As GraphicsPath

End Class
