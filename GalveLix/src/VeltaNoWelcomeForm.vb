' Welcome window opened alongside an editor form: a fixed-size window with no control box that
' holds three link tiles, a "don't show at next start-up" check box and a Close button drawn and
' hit-tested by a buttons tray. SizeChanged places the controls with fixed pixel positions, and
' Paint draws the rounded frame, two separator lines, the tray and a header image. Mouse moves
' update the tray's hovered button, and a mouse down acts on that hovered button; a Close click
' writes the check box choice into the session. Each tile click records a usage stat and then
' opens a web page in the default browser, showing any launch failure as a session error message.
Imports ElviNo
Public Class VeltaNoWelcomeForm

#Region " Constants "
  Private Const cstQuickTourTitleText = "Take the quick tour."
  Private Const cstQuickTourSubText = ""

  Private Const cstDemoText = "Watch a short demo."
  Private Const cstDemoSubText = ""

  Private Const cstFirstStepsText = "Take your first steps."
  ''' <summary>
  ''' vbNewLine splits the sub text over two lines when the tile draws it with DrawString.
  ''' </summary>
  Private Const cstFirstStepsSubText = "Click here to let us walk you through" + vbNewLine +
                                       "the creation of your first project!"

  Private Const cstQuickSetupText = "Run quick setup."
  Private Const cstQuickSetupSubText = "Set IEC or IEEE symbols," + vbNewLine +
                                       "Title block logo, ..."

  Private Const cstQuickTourTitle = "VeltaNo quick tour"
  Private Const cstQuickTourURL = "https://www.youtube.com/embed/FjNr-Fz2RC4?autoplay=1&rel=0&Allowfullscreen=1"
  Private Const cstDemoTitle = "VeltaNo demo"
  Private Const cstDemoURL = "https://www.youtube.com/embed/JHGVxk5F00I?autoplay=1&rel=0"

  Private Const cstTutorialsURL = "https://www.cadmaker.example/tutorials.php"
  Private Const cstGetStartedTutorialsURL = "https://my.cadmaker.example/forums/tutorials/get-started"
#End Region

#Region " Class Fields "
  Private _MarginOffSet As Integer = 10             'Offset in pixels from viewer edge to graphic area
  Private _InsideMarginOffSet As Integer = 15       'Offset in pixels on inside of margins
  Private _ButtonsTray As VeltaNoButtonsTray         'VeltaNoButtonsTray responsible for handling buttons tray
  Private _CheckBox As New VeltaNoCheckBoxControl("Don't show at next start-up.")

  Private _Initialising As Boolean = True
#End Region

#Region " Constructor "
  ''' <summary>
  ''' InitializeComponent must run first so the designer-created controls, such as the logo picture
  ''' box, exist before the constructor sets their properties.
  ''' </summary>
  Public Sub New(CurrentEditorForm As VeltaNoEditorForm)
    InitializeComponent()
    DoubleBuffered = True
    Icon = My.Resources.VeltaNoLogoIconFilled
    FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
    ControlBox = False
    ' Setting Width and Height raises SizeChanged, which calls SetDimensionsAndPositions. This
    ' happens before ButtonsTray is assigned, which works because the layout code never touches
    ' the tray. The tile fields are already built by their initializers at this point.
    Width = 900
    Height = 576
    BackColor = Color.FromArgb(255, 248, 251, 224)
    StartPosition = FormStartPosition.CenterScreen
    ' With KeyPreview on, the form's KeyDown sees Escape even while a child control has focus.
    KeyPreview = True
    Me.Text = "VeltaNo Electrical"
    Me.Controls.Add(QuickTourButton)
    Me.Controls.Add(DemoButton)
    Me.Controls.Add(FirstStepsButton)
    Me.Controls.Add(CheckBox)

    _CurrentEditorForm = CurrentEditorForm

    ' ProcessButtonClick matches this exact "Close" text against the tray button's Prompt, so the
    ' two strings must stay identical.
    Dim ButtonsList As New List(Of String)
    ButtonsList.Add("Close")
    ButtonsTray = New VeltaNoButtonsTray(Me, ButtonsList, False, True)
  End Sub

  ''' <summary>
  ''' VeltaNoEditorForm instance
  ''' </summary>
  Private ReadOnly Property CurrentEditorForm As VeltaNoEditorForm

  ''' <summary>
  ''' Offset in pixels from viewer edge to graphic area
  ''' </summary>
  Private ReadOnly Property MarginOffSet As Integer
    Get
      Return _MarginOffSet
    End Get
  End Property
  ''' <summary>
  ''' Offset in pixels on inside of margins
  ''' </summary>
  Private ReadOnly Property InsideMarginOffSet As Integer
    Get
      Return _InsideMarginOffSet
    End Get
  End Property
  ''' <summary>
  ''' VeltaNoButtonsTray responsible for handling buttons tray
  ''' </summary>
  Private Property ButtonsTray As VeltaNoButtonsTray
    Get
      Return _ButtonsTray
    End Get
    Set(value As VeltaNoButtonsTray)
      _ButtonsTray = value
    End Set
  End Property
  ''' <summary>
  ''' Don't show at next start-up check box
  ''' </summary>
  Private ReadOnly Property CheckBox As VeltaNoCheckBoxControl
    Get
      Return _CheckBox
    End Get
  End Property

  Private Property Initialising As Boolean
    Get
      Return _Initialising
    End Get
    Set(value As Boolean)
      _Initialising = value
    End Set
  End Property


  Private WithEvents _QuickTourButton As New VeltaNoWelcomeFormButton(VeltaNoWelcomeFormButton.ButtonStyles.Large, My.Resources.QuickTourIcon, cstQuickTourTitleText, "")
  Private ReadOnly Property QuickTourButton As VeltaNoWelcomeFormButton
    Get
      Return _QuickTourButton
    End Get
  End Property

  Private WithEvents _DemoButton As New VeltaNoWelcomeFormButton(VeltaNoWelcomeFormButton.ButtonStyles.Large, My.Resources.Tutorial, cstDemoText, "")
  Private ReadOnly Property DemoButton As VeltaNoWelcomeFormButton
    Get
      Return _DemoButton
    End Get
  End Property

  Private WithEvents _FirstStepsButton As New VeltaNoWelcomeFormButton(VeltaNoWelcomeFormButton.ButtonStyles.Giant, My.Resources.StartHere, cstFirstStepsText, cstFirstStepsSubText)
  Private ReadOnly Property FirstStepsButton As VeltaNoWelcomeFormButton
    Get
      Return _FirstStepsButton
    End Get
  End Property

  Private _WelcomeHeaderImage As Image = My.Resources.WelcomeWindowHeader
  Private ReadOnly Property WelcomeHeaderImage As Image
    Get
      Return _WelcomeHeaderImage
    End Get
  End Property
#End Region

#Region " Methods "
  ''' <summary>
  ''' Worked positions: the logo left is 10 + 15 - 3 = 22 and the check box left is 25, which is
  ''' where Paint starts its separator lines. The logo spans y 30 to 105, just above the line at y
  ''' 108. The demo tile's left is 60 + 375 + 30 = 465, using the Large tile width. The check box
  ''' follows the form height because it sits 50 px above the bottom of the display rectangle.
  ''' </summary>
  Private Sub SetDimensionsAndPositions()
    LogoIconPicturebox.Height = 75
    LogoIconPicturebox.Width = LogoIconPicturebox.Height
    LogoIconPicturebox.Top = 30
    LogoIconPicturebox.BackgroundImageLayout = ImageLayout.Stretch
    LogoIconPicturebox.BackgroundImage = My.Resources.Round_Logo_100x100
    LogoIconPicturebox.Left = MarginOffSet + InsideMarginOffSet - 3

    QuickTourButton.Top = 360
    QuickTourButton.Left = 60

    DemoButton.Top = QuickTourButton.Top
    DemoButton.Left = QuickTourButton.Right + 30

    FirstStepsButton.Top = 140
    FirstStepsButton.Left = 60

    CheckBox.Left = LogoIconPicturebox.Left + 3
    CheckBox.Top = Me.DisplayRectangle.Height - 50
  End Sub

  Private Sub ProcessButtonClick(ClickedButton As VeltaNoButton)
    Select Case ClickedButton.Prompt
      Case "Close"
        ProcessCloseButtonClick()
    End Select
  End Sub

  ''' <summary>
  ''' Only a Checked box turns the start-up setting off, so an unchecked box leaves the setting as
  ''' it was. With no session, the form still closes but nothing is stored.
  ''' </summary>
  Private Sub ProcessCloseButtonClick()
    Close()
    If VeltaNoGlobalStuff.Session Is Nothing Then Exit Sub
    If CheckBox.Value = VeltaNoCheckBoxControl.Values.Checked Then
      VeltaNoGlobalStuff.Session.ShowWelcomeFormAtStartup = False
    End If

  End Sub
#End Region

#Region " EventHandlers "
  ''' <summary>
  ''' Escape only hides the form, so the check box choice is not written to the session on this
  ''' path.
  ''' </summary>
  Private Sub VeltaNoWelcomeForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
    If e.KeyCode = Keys.Escape Then
      Visible = False
      Exit Sub
    End If

  End Sub

  ''' <summary>
  ''' A press anywhere on the form acts on whichever tray button the last MouseMove marked as
  ''' hovered. With no hovered button, the press does nothing.
  ''' </summary>
  Private Sub VeltaNoWelcomeForm_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
    If Not ButtonsTray.MouseOverButton Is Nothing Then
      ProcessButtonClick(ButtonsTray.MouseOverButton)
    End If
  End Sub

  Private Sub VeltaNoWelcomeForm_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
    ' This guard covers mouse moves that arrive before the tray has been assigned.
    If Not ButtonsTray Is Nothing Then
      ButtonsTray.SetMouseOverButton(e.Location)
    End If

  End Sub

  Private Sub VeltaNoWelcomeForm_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
    With e.Graphics
      .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

      Dim MyRectangle As Rectangle
      ' The frame is inset by MarginOffSet on every side. For example, a display width of 894
      ' gives X = 10 and width 874.
      MyRectangle = Me.DisplayRectangle
      MyRectangle.X = MarginOffSet
      MyRectangle.Width -= 2 * MarginOffSet
      MyRectangle.Y = MarginOffSet
      MyRectangle.Height -= 2 * MarginOffSet

      ' The rounded corners use a radius of 10.
      Using b As New Pen(Color.FromArgb(255, 78, 78, 78), 1), RRPath As Drawing2D.GraphicsPath = VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(MyRectangle, 10)
        e.Graphics.DrawPath(b, RRPath)
      End Using

      Dim HorizLineBeginX = MarginOffSet + InsideMarginOffSet
      Dim HorizLineEndX = MyRectangle.Right - InsideMarginOffSet
      ' The first line reuses the begin X as its Y, so it is drawn at y 25, matching the left
      ' inset. The second line's 108 clears the bottom of the 75 px logo, which ends at 105.
      Dim HorizLine1Y = HorizLineBeginX
      Dim HorizLine2Y = 108

      Using p As New Pen(Color.FromArgb(255, 120, 120, 120), 1)
        e.Graphics.DrawLine(p, HorizLineBeginX, HorizLine1Y, HorizLineEndX, HorizLine1Y)
        e.Graphics.DrawLine(p, HorizLineBeginX, HorizLine2Y, HorizLineEndX, HorizLine2Y)
      End Using

      ButtonsTray.Draw(e.Graphics)

      ' The header image is drawn at its native size, starting at the logo's right edge and 20 px
      ' below the logo's top.
      Dim ImageLocation As New Point(LogoIconPicturebox.Right, LogoIconPicturebox.Top + 20)
      Dim ImageRect As New Rectangle
      With ImageRect
        .Location = ImageLocation
        .Size = New Size(WelcomeHeaderImage.Width, WelcomeHeaderImage.Height)
      End With
      .DrawImage(WelcomeHeaderImage, ImageRect)

    End With
  End Sub

  ''' <summary>
  ''' Every size change re-runs the layout and queues a repaint, and MaximizedBounds is kept equal
  ''' to the current display rectangle.
  ''' </summary>
  Private Sub VeltaNoWelcomeForm_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
    SetDimensionsAndPositions()
    Invalidate()

    Me.MaximizedBounds = Me.DisplayRectangle
  End Sub

  Private Sub _QuickTourButton_Click(sender As Object, e As EventArgs) Handles _QuickTourButton.Click
    ' The stat is recorded before the launch, so a click counts even when the browser fails to
    ' start.
    VeltaNoGlobalStuff.SetUserStat(VeltaNoGlobalStuff.UserStatsLabels.QuickTourClicks)

    Try
      ' Passing a URL to Process.Start hands it to the default handler. Any exception is reported
      ' to the user instead of propagating.
      System.Diagnostics.Process.Start(cstQuickTourURL)
    Catch ex As System.Exception
      VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser." + vbNewLine + vbNewLine +
                        "Error detail: " + ex.Message,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error)
    End Try

  End Sub

  Private Sub _DemoButton_Click(sender As Object, e As EventArgs) Handles _DemoButton.Click
    VeltaNoGlobalStuff.SetUserStat(VeltaNoGlobalStuff.UserStatsLabels.DemoClicks)

    Try
      System.Diagnostics.Process.Start(cstDemoURL)
    Catch ex As System.Exception
      VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser." + vbNewLine + vbNewLine +
                        "Error detail: " + ex.Message,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error)
    End Try

  End Sub

  ''' <summary>
  ''' Tool tips are switched off and their displayed state is reset. The form then closes before the
  ''' browser starts, so any launch error message appears after the welcome window is gone.
  ''' </summary>
  Private Sub _FirstStepsButton_Click(sender As Object, e As EventArgs) Handles _FirstStepsButton.Click
    VeltaNoGlobalStuff.SetUserStat(VeltaNoGlobalStuff.UserStatsLabels.FirstStepsClicks)
    VeltaNoGlobalStuff.Session.ShowToolTips = False
    VeltaNoGlobalStuff.Session.ToolTipsManager.ResetDisplayedToolTips()
    Me.Close()

    Try
      System.Diagnostics.Process.Start(cstGetStartedTutorialsURL)
    Catch ex As System.Exception
      VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser." + vbNewLine + vbNewLine +
                        "Error detail: " + ex.Message,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error)
    End Try
  End Sub
#End Region

End Class
