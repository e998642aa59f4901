Imports System.Drawing.Drawing2D

Partial Public Class VeltaNoControlDisplayTools
    ''' <summary>
    ''' The one member of GalveLix's VeltaNoControlDisplayTools that the installer's buttons call.
    ''' </summary>
    Public Shared Function GetRoundedRectangleGraphicsPath(ByVal area As Rectangle, ByVal radius As Integer) As GraphicsPath
        Return VeltaNoCommonControlTools.GetRoundedRectangleGraphicsPath(area, radius)
    End Function
End Class
