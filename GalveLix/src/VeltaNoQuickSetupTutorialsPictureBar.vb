' Shows a tutorials image in a fixed 447 by 114 picture box that adds itself to the given parent,
' and opens a web page when pressed. MouseEnter and MouseLeave set MouseOver. Its setter repaints
' only when the value actually changes. Paint then lays a translucent gray film over the image
' while the pointer is inside.
Imports System.Drawing.Drawing2D

Public Class VeltaNoQuickSetupTutorialsPictureBar
    Inherits PictureBox

    Public Sub New(ByVal ParentControl As Control)
        ParentControl.Controls.Add(Me)
        BackgroundImageLayout = ImageLayout.Zoom
        BackgroundImage = My.Resources.Tutorials
        Width = 447
        Height = 114
    End Sub


    Private _MouseOver As Boolean
    Private Property MouseOver As Boolean
        Get
            Return _MouseOver
        End Get
        Set(ByVal value As Boolean)
            ' Returning early on an unchanged value avoids repainting on every repeated enter or
            ' leave.
            If value = _MouseOver Then Exit Property

            _MouseOver = value
            Invalidate()
        End Set
    End Property

    Private Sub TutorialsPictureBar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
        Handles Me.MouseDown
        Try
            ' Any exception from starting the browser is caught and discarded, so a failed launch
            ' leaves the click with no visible effect.
            Process.Start("https://www.cadvendor.example/tutorials.php")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub TutorialsPictureBar_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles Me.MouseEnter
        Me.MouseOver = True
    End Sub

    Private Sub TutorialsPictureBar_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles Me.MouseLeave
        Me.MouseOver = False
    End Sub

    Private Sub TutorialsPictureBar_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) _
        Handles Me.Paint
        If MouseOver Then
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            ' An alpha of 50 out of 255 keeps the overlay about one-fifth opaque, so the image
            ' stays visible underneath.
            Using darkFill As New SolidBrush(Color.FromArgb(50, 78, 78, 78))
                Dim rect = New RectangleF
                rect = Me.DisplayRectangle
                ' The rectangle is inset one pixel on each side, so at 447 by 114 the fill covers
                ' 445 by 112 starting at (1,1).
                rect.X += 1
                rect.Y += 1
                rect.Width -= 2
                rect.Height -= 2
                e.Graphics.FillRectangle(darkFill, rect)
            End Using
        End If
    End Sub
End Class
