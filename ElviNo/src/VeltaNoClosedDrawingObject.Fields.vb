Partial Public Class VeltaNoClosedDrawingObject

    ''' <summary>Whether the outline is drawn ("Draw line" property).</summary>
    Private _CashedDrawLine As Boolean
    Private _CashedFillColor As Color
    Private _CashedFillColorTransparency As Integer

End Class
