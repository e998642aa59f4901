' Caches the two circle paths that all sizing handles share, built on first use.
Partial Public Class VeltaNoSizingHandle

    Private Shared _SizingHandlePath As Drawing2D.GraphicsPath
    Private Shared _HighlightedSizingHandlePath As Drawing2D.GraphicsPath

End Class
