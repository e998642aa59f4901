Imports System.Drawing.Drawing2D
Public Class VeltaNoPLCBlocksPerModuleSelector
    Public Sub New()
        InitializeComponent()
        Me.Text = "VeltaNo PLC module creation wizard"
        Me.Icon = My.Resources.VeltaNoLogoIcon
    End Sub
    ''' <summary>
    ''' Starts True and only the OK button clears it, so closing the form in any other way is
    ''' reported to the caller as a cancel.
    ''' </summary>
    Private _CancelClicked As Boolean = True
    Public ReadOnly Property CancelClicked() As Boolean
        Get
            Return _CancelClicked
        End Get
    End Property
    ''' <summary>
    ''' Select Case True takes the first Case whose check box is checked, testing One before Two; if
    ''' neither is checked (including when nothing is checked at all), the result falls through to
    ''' Four.
    ''' </summary>
    Public ReadOnly Property SelectedBlocksPerModule() As ElviNo.VeltaNoPLCModule.BlocksPerModule
        Get
            Select Case True
                Case OneBlockSelection.Checked
                    Return ElviNo.VeltaNoPLCModule.BlocksPerModule.One
                Case TwoBlocksSelection.Checked
                    Return ElviNo.VeltaNoPLCModule.BlocksPerModule.Two
                Case Else
                    Return ElviNo.VeltaNoPLCModule.BlocksPerModule.Four
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The Paint handlers draw a border only around the box whose selection is checked, so after a
    ''' click all three boxes are repainted: the old selection loses its border and the new one
    ''' gains it.
    ''' </summary>
    Private Sub InvalidateAllPictureBoxes()
        OneBlockPictureBox.Invalidate()
        TwoBlocksPictureBox.Invalidate()
        FourBlocksPictureBox.Invalidate()
    End Sub

    Private Sub OneBlockPictureBox_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles OneBlockPictureBox.MouseClick
        ' Clicking the picture has the same effect as checking its option, so
        ' SelectedBlocksPerModule reads the same state whichever the user clicked.
        OneBlockSelection.Checked = True
        InvalidateAllPictureBoxes()
    End Sub

    Private Sub TwoBlocksPictureBox_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TwoBlocksPictureBox.MouseClick
        TwoBlocksSelection.Checked = True
        InvalidateAllPictureBoxes()
    End Sub

    Private Sub FourBlocksPictureBox_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles FourBlocksPictureBox.MouseClick
        FourBlocksSelection.Checked = True
        InvalidateAllPictureBoxes()
    End Sub

    Private Sub OneBlockPictureBox_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles OneBlockPictureBox.MouseEnter
        ' Hovering gives the box a half-transparent grey background as feedback, and the matching
        ' MouseLeave handler restores opaque white; Invalidate makes the change show at once.
        OneBlockPictureBox.BackColor = Color.FromArgb(128, 128, 128, 128)
        OneBlockPictureBox.Invalidate()
    End Sub

    Private Sub OneBlockPictureBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles OneBlockPictureBox.MouseLeave
        OneBlockPictureBox.BackColor = Color.FromArgb(255, 255, 255, 255)
        OneBlockPictureBox.Invalidate()
    End Sub

    Private Sub TwoBlocksPictureBox_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles TwoBlocksPictureBox.MouseEnter
        TwoBlocksPictureBox.BackColor = Color.FromArgb(128, 128, 128, 128)
        TwoBlocksPictureBox.Invalidate()
    End Sub

    Private Sub TwoBlocksPictureBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles TwoBlocksPictureBox.MouseLeave
        TwoBlocksPictureBox.BackColor = Color.FromArgb(255, 255, 255, 255)
        TwoBlocksPictureBox.Invalidate()
    End Sub

    Private Sub FourBlocksPictureBox_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles FourBlocksPictureBox.MouseEnter
        FourBlocksPictureBox.BackColor = Color.FromArgb(128, 128, 128, 128)
        FourBlocksPictureBox.Invalidate()
    End Sub

    Private Sub FourBlocksPictureBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles FourBlocksPictureBox.MouseLeave
        FourBlocksPictureBox.BackColor = Color.FromArgb(255, 255, 255, 255)
        FourBlocksPictureBox.Invalidate()
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        ' Clearing the flag before hiding is what tells the caller the choice was confirmed.
        ' Hiding rather than disposing leaves the form's properties readable afterwards.
        _CancelClicked = False
        Me.Hide()
    End Sub

    Private Sub OneBlockPictureBox_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles OneBlockPictureBox.Paint
        If OneBlockSelection.Checked Then
            ' The pen is made in a Using block, so it is disposed after every paint. A 3-pixel
            ' opaque blue border is drawn only while this option is checked.
            Using RecPen As New Pen(Color.FromArgb(255, 0, 0, 255), 3)
                ' The rectangle is inset 2 pixels on each side and shrunk by 4, so the 3-pixel
                ' pen, which straddles the outline, stays inside the control. For a 100x80 box,
                ' the rectangle is (2,2,96,76) and its right edge sits at x=98, within 0 to 99.
                Dim RecRectangle As New Rectangle
                RecRectangle.X = 2
                RecRectangle.Y = 2
                RecRectangle.Width = OneBlockPictureBox.Width - 4
                RecRectangle.Height = OneBlockPictureBox.Height - 4
                ' Anti-aliasing smooths the thick border's edges. It is set on this paint's
                ' Graphics only, so it does not carry over to other paints.
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                e.Graphics.DrawRectangle(RecPen, RecRectangle)
            End Using
        End If
    End Sub

    Private Sub TwoBlocksPictureBox_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles TwoBlocksPictureBox.Paint
        ' Same border drawing as the one-block box, shown only while the two-blocks option is
        ' checked.
        If TwoBlocksSelection.Checked Then
            Using RecPen As New Pen(Color.FromArgb(255, 0, 0, 255), 3)
                Dim RecRectangle As New Rectangle
                RecRectangle.X = 2
                RecRectangle.Y = 2
                RecRectangle.Width = TwoBlocksPictureBox.Width - 4
                RecRectangle.Height = TwoBlocksPictureBox.Height - 4
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                e.Graphics.DrawRectangle(RecPen, RecRectangle)
            End Using
        End If
    End Sub

    Private Sub FourBlocksPictureBox_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles FourBlocksPictureBox.Paint
        ' Same border drawing as the one-block box, shown only while the four-blocks option is
        ' checked.
        If FourBlocksSelection.Checked Then
            Using RecPen As New Pen(Color.FromArgb(255, 0, 0, 255), 3)
                Dim RecRectangle As New Rectangle
                RecRectangle.X = 2
                RecRectangle.Y = 2
                RecRectangle.Width = FourBlocksPictureBox.Width - 4
                RecRectangle.Height = FourBlocksPictureBox.Height - 4
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                e.Graphics.DrawRectangle(RecPen, RecRectangle)
            End Using
        End If
    End Sub
End Class
