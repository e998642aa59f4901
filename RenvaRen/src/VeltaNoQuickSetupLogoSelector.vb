' A PictureBox that shows a centered, semi-transparent hint until the user double-clicks and picks
' an image file, which then becomes the zoomed background image. The constructor attaches the
' control to its parent and sets its size and colors. The Paint handler passes its Graphics to
' Draw. Draw paints the hint only while BackgroundImage is Nothing, so a loaded image hides the
' hint on the next repaint.
Imports GalveLix.VeltaNoControlDisplayTools
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Public Class VeltaNoQuickSetupLogoSelector
    Inherits PictureBox

#Region " Constructors "

    Public Sub New(ByVal Parent As Control)

        Parent.Controls.Add(Me)

        ' Height copies Width, so the control is a 110 by 110 square.
        Me.Width = 110
        Me.Height = Me.Width
        Me.BackgroundImageLayout = ImageLayout.Zoom

        Me.Font = New Font("Arial", 10)
        ' Alpha 120 makes the hint text a translucent dark gray over the white background.
        Me.ForeColor = Color.FromArgb(120, 20, 20, 20)
        Me.BackColor = Color.White
        Me.BorderStyle = BorderStyle.FixedSingle
    End Sub

#End Region


#Region " Properties "

    Private Property Font As System.Drawing.Font
    Private Property ForeColor As System.Drawing.Color
    Private _DefaultText As String
    Private ReadOnly Property DefaultText() As String
        Get
            ' The hint is built once, on first read, and spans two lines, so MeasureString in Draw
            ' returns a two-line height.
            If Me._DefaultText Is Nothing Then
                Me._DefaultText = "Double-Click to" & ControlChars.NewLine & "select a logo."
            End If

            Return Me._DefaultText

        End Get
    End Property

    Private Property SelectedImage As Image
    Private ReadOnly Property DefaultTextRetangle() As Rectangle
        Get

        End Get
    End Property

#End Region


    Private Sub LogoSelector_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DoubleClick

        Dim ImageBrowser As New OpenFileDialog
        Dim LogoImage As Image = Nothing

        ' Any result other than Cancel goes on to load the file. A file that is not an image
        ' throws in FromFile and lands in the Catch, leaving the previous image and look
        ' unchanged.
        If ImageBrowser.ShowDialog(Me) <> DialogResult.Cancel Then

            Try
                Dim NewImage As Image = System.Drawing.Image.FromFile(ImageBrowser.FileName)
                ' The old image is disposed only after the new one is assigned, so the control
                ' never holds a disposed image. On the first selection OldImage is Nothing and
                ' nothing is disposed.
                Dim OldImage As Image = Me.BackgroundImage
                Me.BackgroundImage = NewImage
                If OldImage IsNot Nothing Then OldImage.Dispose()
                ' Once a logo is shown, the border and white fill are dropped so only the image is
                ' visible.
                Me.BorderStyle = Windows.Forms.BorderStyle.None
                Me.BackColor = Color.Transparent

            Catch ex As Exception
                MessageBox.Show("The file selected is not an image file.", "VeltaNo Electrical", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Try

        End If
    End Sub

    Private Function CenterTextDisplayedArea(ByVal SourceArea As RectangleF) As RectangleF
        ' The size is kept and the origin is moved so the box sits in the middle. For example, a
        ' width of 110 and a text width of 90 give X = (110 - 90) / 2 = 10.
        SourceArea.X = (Me.Width - SourceArea.Width) / 2
        SourceArea.Y = (Me.Height - SourceArea.Height) / 2
        Return SourceArea

    End Function

#Region " Draw PictureBox "

    Private Sub Draw(ByVal LogoSelectorGraphics As System.Drawing.Graphics)

        If Me.BackgroundImage Is Nothing Then

            Using TextBrush As New SolidBrush(Me.ForeColor)
                Dim TextSize As SizeF = LogoSelectorGraphics.MeasureString(Me.DefaultText, Me.Font)

                Dim TextArea As New RectangleF
                TextArea.Size = TextSize
                TextArea = Me.CenterTextDisplayedArea(TextArea)

                LogoSelectorGraphics.TextRenderingHint = TextRenderingHint.AntiAlias
                LogoSelectorGraphics.DrawString(Me.DefaultText, Me.Font, TextBrush, TextArea)
            End Using

        End If

    End Sub

    Private Sub LogoSelector_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Me.Draw(e.Graphics)
    End Sub

#End Region

End Class
