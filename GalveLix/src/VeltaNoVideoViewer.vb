' Shows a video in a dialog form, with an embedded web browser under a shadowed header and an
' icon, a custom-drawn button tray and a full-screen picture box. Callers must run Initialise,
' which sets the header text and builds the tray. It then clears the Initialising flag so layout
' can run, navigates the browser and pumps messages until DocumentCompleted sets a flag or loading
' gives up. Only then does it show the form modally. Resizing repeats the layout and repaints. The
' Paint handler draws a rounded border and two rules placed from the header label's position, and
' mouse events pass hit testing to the tray.
Option Strict On

Imports System.Drawing.Drawing2D
Imports ElviNo

Public Class VeltaNoVideoViewer
    Const cstStartURL As String = "https://www.youtube.com/embed/"
    Const cstEndURL As String = "?rel=0"
    ''' <summary>
    ''' MarginOffSet is the gap from the form edge to the rounded border, and InsideMarginOffSet is
    ''' the further gap from the border to the content.
    ''' </summary>
    Private _MarginOffSet As Integer = 10
    Private _InsideMarginOffSet As Integer = 15
    Private Property ButtonsTray As VeltaNoButtonsTray
    Private Property BrowserDocumentCompleted As Boolean = False
    ''' <summary>
    ''' Stays True until Initialise, so size changes raised while the constructor sets Width and
    ''' Height skip the layout.
    ''' </summary>
    Private Property Initialising As Boolean = True
    Private Property IconImage As Image = Nothing
    Private ReadOnly Property HeaderLabel As VeltaNoFormHeaderLabel = New VeltaNoFormHeaderLabel
    Private Property ExternalNavigaton As Boolean = False
    Private Property BrowserHandlerAdded As Boolean

    Public Sub New()
        'Call the parent constructor first, always
        MyBase.New()

        Me.InitializeComponent()

        ' Double buffering avoids flicker from the custom border and tray painting.
        Me.DoubleBuffered = True

        Me.Icon = My.Resources.VeltaNoLogoIconFilled

        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
        Me.Width = 900
        Me.Height = 800

        Me.BackColor = Drawing.Color.FromArgb(255, 248, 251, 224)
        Me.StartPosition = FormStartPosition.CenterScreen

        'This will allow this form to get the KeyDown event before its controls.
        Me.TopMost = True
        Me.KeyPreview = True

        Me.Text = "VeltaNo Electrical tool tips"

        AddHandler Me.Browser.Navigating, AddressOf Me.Browser_Navigating
    End Sub

    Private ReadOnly Property MarginOffSet As Integer
        Get
            Return Me._MarginOffSet
        End Get
    End Property

    Private ReadOnly Property InsideMarginOffSet As Integer
        Get
            Return Me._InsideMarginOffSet
        End Get
    End Property

    Private Sub SetDimensionsAndPositions()
        If Me.Initialising Then
            Exit Sub
        End If


        Me.Controls.Add(Me.HeaderLabel)

        Me.HeaderLabel.ForeColor = Color.FromArgb(255, 183, 0, 0)

        Me.HeaderLabel.Top = 40
        ' With the default margins this is 10 + 15 - 7 = 18 pixels from the left.
        Me.HeaderLabel.Left = Me.MarginOffSet + Me.InsideMarginOffSet - 7
        Me.HeaderLabel.Width = Me.Width - 200

        ' The icon is a square as tall as the header label, raised 5 pixels above the label's top.
        Me.IdeaIconPicturebox.Height = Me.HeaderLabel.Height
        Me.IdeaIconPicturebox.Width = Me.IdeaIconPicturebox.Height
        Me.IdeaIconPicturebox.Top = Me.HeaderLabel.Top - 5


        If Me.IconImage Is Nothing Then
            Me.IconImage = My.Resources.VideoIcon
        End If

        Me.IdeaIconPicturebox.BackgroundImageLayout = ImageLayout.Stretch
        Me.IdeaIconPicturebox.BackgroundImage = Me.IconImage

        ' Right-aligns the icon inside the inner margin, with a further 7 pixel shift left.
        Me.IdeaIconPicturebox.Left = Me.DisplayRectangle.Width - Me.MarginOffSet - Me.InsideMarginOffSet -
                                Me.IdeaIconPicturebox.Width - 7


        Me.Browser.Left = Me.HeaderLabel.Left + 3
        ' The browser runs from 3 pixels right of the header's left edge to 10 pixels past the
        ' icon's right edge. With a header left of 18, the browser starts at 21.
        Me.Browser.Width = Me.IdeaIconPicturebox.Right - Me.Browser.Left + 10

        Me.Browser.Top = Me.HeaderLabel.Bottom + Me.MarginOffSet + 25
        ' Subtracting 10 + 15 + 60 = 85 leaves room under the browser for the full-screen button.
        Me.Browser.Height = Me.DisplayRectangle.Height - Me.Browser.Top - Me.MarginOffSet - Me.InsideMarginOffSet - 60


        Me.Controls.Add(Me.FullScreenButton)
        Me.FullScreenButton.BackgroundImageLayout = ImageLayout.Stretch
        Me.FullScreenButton.BackgroundImage = My.Resources.FullScreenButton
        Me.FullScreenButton.Width = 100
        Me.FullScreenButton.Height = 49
        ' Measured from the form's outer Height, so the title bar and borders count in the 110
        ' pixels.
        Me.FullScreenButton.Top = Me.Height - 110
        Me.CenterControl(Me.FullScreenButton)


    End Sub

    Private Sub CenterControl(SourceControl As Control)
        ' Centers horizontally within the parent's outer width. With a parent width of 900 and a
        ' button width of 100, Left becomes 400.
        SourceControl.Left = CInt((SourceControl.Parent.Width - SourceControl.Width) / 2)
    End Sub

    Private Sub ProcessButtonClick(ClickedButton As VeltaNoButton)
        ' Matches the tray button by its label text. Initialise creates only a "Close" button.
        Select Case ClickedButton.Prompt

            Case "Close"
                Me.ProcessCloseButtonClick()
        End Select
    End Sub

    Private Sub ProcessCloseButtonClick()
        Me.Close()
    End Sub

    Public Sub Initialise(HeaderText As String,
                          VideoURL As String,
                          Optional IconImage As Image = Nothing)
        Dim lButtonLabels As List(Of String)
        Dim lStartTime As DateTime

        Me.HeaderLabel.HeaderText = HeaderText

        lButtonLabels = New List(Of String)
        lButtonLabels.Add("Close")
        Me.ButtonsTray = New VeltaNoButtonsTray(Me, lButtonLabels, False, True)

        ' Initialising must be cleared before calling SetDimensionsAndPositions, or its guard
        ' would skip the layout.
        Me.Initialising = False
        ' Set before the layout so a supplied image is used. Nothing makes the layout fall back to
        ' the video icon.
        Me.IconImage = IconImage
        Me.SetDimensionsAndPositions()

        ' The start of the load wait, checked by the loop below.
        lStartTime = Now
        Me.Browser.Navigate(VideoURL)

        ' Pumping messages lets DocumentCompleted fire while this call blocks. It gives up once
        ' the seconds part of the elapsed time exceeds 10, or at once where a message box has
        ' found that the browser renders nothing (no HTML engine, as under Mono).
        Do
            Application.DoEvents()

            If Me.BrowserDocumentCompleted Then
                Exit Do

            ElseIf (Now - lStartTime).Seconds > 10 OrElse VeltaNoPlainTextDisplay.BrowserRendersNothing Then
                VeltaNoGlobalStuff.Session.ShowMessage("Error loading video.",
                                                      MessageBoxButtons.OK, MessageBoxIcon.Error)

                ' Returning here means ShowDialog is never reached on a failed load.
                Me.Close()
                Return
            End If

        Loop

        Me.ExternalNavigaton = True
        ' Blocks the caller until the dialog closes.
        Me.ShowDialog()
    End Sub

    Private Sub VeltaNoVideoViewer_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then

            ' Escape only hides the form and does not call Close. KeyPreview lets the form see the
            ' key before the browser does.
            Me.Visible = False

        End If
    End Sub

    Private Sub VeltaNoVideoViewer_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        ' Acts on whichever tray button the last MouseMove marked as being under the cursor.
        If Not Me.ButtonsTray.MouseOverButton Is Nothing Then
            Me.ProcessButtonClick(Me.ButtonsTray.MouseOverButton)
        End If

    End Sub

    Private Sub VeltaNoVideoViewer_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        ' Lets the tray track hover state from the cursor position in form coordinates.
        Me.ButtonsTray.SetMouseOverButton(e.Location)
    End Sub

    Private Sub VeltaNoVideoViewer_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        ' Calculate our main rectangle
        Dim lDisplayRect As Rectangle
        lDisplayRect = Me.DisplayRectangle
        lDisplayRect.X = Me.MarginOffSet
        lDisplayRect.Width = lDisplayRect.Width - (2 * Me.MarginOffSet)
        lDisplayRect.Y = Me.MarginOffSet
        ' Insets the display area by the margin on every side. A 884-pixel-wide area gives a
        ' border from x=10 to x=874.
        lDisplayRect.Height = lDisplayRect.Height - (2 * Me.MarginOffSet)


        Using lTempPen As New Pen(Drawing.Color.FromArgb(255, 78, 78, 78), 1)
            ' Draw the rounded border
            Using lPath As GraphicsPath = VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(lDisplayRect, 10)
                e.Graphics.DrawPath(lTempPen, lPath)
            End Using
        End Using

        Dim lLeft As Integer = Me.MarginOffSet + Me.InsideMarginOffSet
        Dim lRight As Integer = lDisplayRect.Right - Me.InsideMarginOffSet
        ' The top rule sits at y = 10 + 15 = 25. The lower rule sits 5 pixels under the header
        ' label, whose display bottom equals its height.
        Dim lTop As Integer = lLeft
        Dim lBottom As Integer = Me.HeaderLabel.Top + Me.HeaderLabel.DisplayRectangle.Bottom + 5

        Using lTempPen As New Pen(Drawing.Color.FromArgb(255, 120, 120, 120), 1)
            e.Graphics.DrawLine(lTempPen, lLeft, lTop, lRight, lTop)
            e.Graphics.DrawLine(lTempPen, lLeft, lBottom, lRight, lBottom)
        End Using


        ' Draw the buttons
        Me.ButtonsTray.Draw(e.Graphics)

    End Sub


    Private Sub VeltaNoVideoViewer_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' The layout does nothing until Initialise has run. Invalidate is needed because the
        ' border and rules are painted rather than being child controls.
        Me.SetDimensionsAndPositions()
        Me.Invalidate()
    End Sub

    Private Sub Browser_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles Browser.DocumentCompleted
        ' Ends the wait loop in Initialise.
        Me.BrowserDocumentCompleted = True
    End Sub

    Private Sub _Browser_NewWindow(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Browser.NewWindow
        ' Cancels any pop-up window the page asks for and closes the viewer as well.
        e.Cancel = True
        Me.Close()
    End Sub

    Private Sub MainWindow_NewWindow3(ByRef ppDisp As Object, ByRef Cancel As Boolean, dwFlags As UInteger, bstrUrlContext As String, bstrUrl As String)
        Try
            ' Passes the requested URL to the shell, which opens it in the default browser. Any
            ' failure is reported instead of being thrown.
            Process.Start(bstrUrl)
        Catch lException As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser." & vbCrLf & vbCrLf &
                                                  "Error detail: " & lException.Message,
                                                  MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

#Region "Full Screen button code"
    ''' <summary>
    ''' WithEvents is needed for the Handles clauses below to attach to this picture box.
    ''' </summary>
    Private WithEvents _FullScreenButton As New PictureBox
    Private ReadOnly Property FullScreenButton As PictureBox
        Get
            Return Me._FullScreenButton
        End Get
    End Property

    Private Property MouseOverFullScreenButton As Boolean = False

    Private Sub _FullScreenButton_Click(sender As Object, e As EventArgs) Handles _FullScreenButton.Click
        ' Closes the viewer first, then opens the page the embedded browser currently shows in the
        ' default browser.
        Me.Close()

        Try
            Process.Start(Me.Browser.Url.ToString)
        Catch lException As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser." & vbCrLf & vbCrLf &
                                                  "Error detail: " & lException.Message,
                                                  MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub _FullScreenButton_MouseEnter(sender As Object, e As EventArgs) Handles _FullScreenButton.MouseEnter
        ' The hover flag drives the overlay in the Paint handler, and Invalidate forces that
        ' repaint.
        Me.MouseOverFullScreenButton = True
        Me.FullScreenButton.Invalidate()
    End Sub

    Private Sub _FullScreenButton_MouseLeave(sender As Object, e As EventArgs) Handles _FullScreenButton.MouseLeave
        Me.MouseOverFullScreenButton = False
        Me.FullScreenButton.Invalidate()
    End Sub

    Private Sub _FullScreenButton_Paint(sender As Object, e As PaintEventArgs) Handles _FullScreenButton.Paint
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        ' While hovered, a half-transparent dark fill covers the button's background image.
        If Me.MouseOverFullScreenButton Then
            Using lBrush = New SolidBrush(Drawing.Color.FromArgb(128, 78, 78, 78))
                e.Graphics.FillRectangle(lBrush, 0, 0, Me.FullScreenButton.Width, Me.FullScreenButton.Height)
            End Using
        End If

    End Sub



#End Region

End Class
