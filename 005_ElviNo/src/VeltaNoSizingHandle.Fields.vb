Imports System.Drawing.Drawing2D

Partial Public Class VeltaNoSizingHandle

    Private Shared _SizingHandlePath As GraphicsPath
    Private Shared _HighlightedSizingHandlePath As GraphicsPath

End Class
