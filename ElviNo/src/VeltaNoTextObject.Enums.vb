Partial Public Class VeltaNoTextObject

    ''' <summary>
    ''' Horizontal alignment; the numbers are the DXF horizontal alignment codes (written as
    ''' integers by VeltaNoExportedTextObject).
    ''' </summary>
    Public Enum TextAlignments
        Left = 0
        Center = 1
        Right = 2
    End Enum

    ''' <summary>
    ''' Line style of the text contour, read from the "Contour line style" property; same members
    ''' and values as VeltaNoDrawingObject.LineStyles.
    ''' </summary>
    Public Enum LineStyles
        Plain
        Dotted
        Axis
    End Enum

End Class
