' Paints header text on a picture box as a faint grey shadow and then as a solid copy in the
' control's ForeColor, giving a drop-shadow effect. Both passes use the same bold Calibri at a
' rescaled 24-point size.
Imports System.Drawing.Drawing2D

Public Class VeltaNoFormHeaderLabel
    Inherits PictureBox

    Public Property HeaderText As String = ""


    Private Sub VeltaNoFormHeaderLabel_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        ' The shadow pass runs first so the foreground pass covers it, and its alpha of 90 out of
        ' 255 keeps it faint.
        Using lBrush As New SolidBrush(Drawing.Color.FromArgb(90, 78, 78, 78))
            Dim lPoint As Point
            lPoint = New Point
            lPoint.Y = 1
            ' The shadow starts at (11,1) and the foreground at (10,0), so the shadow shows one
            ' pixel right of and below the text.
            lPoint.X = 11
            Using lFont As New Font("Calibri", ElviNo.VeltaNoCommonControlTools.GetRescaledFontSize(24), FontStyle.Bold)
                e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                e.Graphics.DrawString(HeaderText, lFont, lBrush, lPoint)
            End Using
        End Using

        Using lBrush As New SolidBrush(Me.ForeColor)
            Dim lPoint As Point
            lPoint = New Point
            lPoint.Y = 0
            lPoint.X = 10
            Using lFont As New Font("Calibri", ElviNo.VeltaNoCommonControlTools.GetRescaledFontSize(24), FontStyle.Bold)
                e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                e.Graphics.DrawString(HeaderText, lFont, lBrush, lPoint)
            End Using
        End Using


    End Sub


End Class
