' Holds the line style that the constructor and LoadFromFile set and LineStyle returns.
Partial Public MustInherit Class VeltaNoExportedDrawingObject

    Private _LineStyle As VeltaNoDrawingObject.LineStyles

End Class
