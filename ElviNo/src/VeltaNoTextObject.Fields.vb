Partial Public Class VeltaNoTextObject

    ''' <summary>Pen of the text contour, built on first use and disposed by the cache resets.</summary>
    Private _CashedContourPen As Pen
    ''' <summary>Outline of the text, built on first use and disposed by the cache resets.</summary>
    Private _CashedTextGraphicsPath As Drawing2D.GraphicsPath
    Private _CurrentUI As VeltaNoInterfaces.IVeltaNoUI

End Class
