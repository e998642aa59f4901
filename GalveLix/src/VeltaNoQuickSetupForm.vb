' Runs a wizard in a fixed-size, topmost window and turns the user's choices into a
' VeltaNoQuickSetupResults object. The pages are picture boxes laid side by side in a tray inside
' the center box. A page is shown by sliding the tray on a 30 ms timer until the tray's Left
' equals minus that page's Left. FrameChain lists the pages in the order they are visited and
' CurrentFrameIndex points into it, so choosing IEC takes the numbering page out of the chain and
' moves the later pages into its slot, while IEEE or Australian/NZ puts it back. Passing the last
' page saves the results, clears Cancelled and closes the form; any other close goes through a
' confirmation box in FormClosing.
Imports ElviNo
Imports System.Drawing
Imports System.Windows.Forms
Imports ElviNo.VeltaNoQuickSetupResults


''' <summary>
''' Beyond what Form provides, the public members are SetupResult, SetupSesults and Cancelled.
''' Pages, buttons and scroll state are private and are built in the constructor.
''' </summary>
Public Class VeltaNoQuickSetupForm

    ' ------------
    ' Declarations
    ' ------------

    ' PUBLIC type
    Private _SetupResult As New ElviNo.VeltaNoQuickSetupResults

    ' Main objects of the display
    Private WithEvents _CenterPictureBox As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' Rounded outline of the whole client area. It is built on the first read of FormContourPath
    ''' and cached, so it keeps the size the form had at that moment even if the form is resized
    ''' later.
    ''' </summary>
    Private _FormContourPath As Drawing2D.GraphicsPath
    ''' <summary>
    ''' Same lazy caching as the form outline, but as a plain rectangle one pixel short of the
    ''' center box on the right and bottom.
    ''' </summary>
    Private _CenterPictureBoxContourPath As Drawing2D.GraphicsPath
    ''' <summary>
    ''' Created in the constructor with the center box passed in. Previous starts hidden because the
    ''' wizard opens on the first page, where AncorCurrentFrameIfPossible also hides it on the way
    ''' back.
    ''' </summary>
    Private WithEvents _PreviousButton As VeltaNoQuickSetupProgressButton
    Private WithEvents _NextButton As VeltaNoQuickSetupProgressButton

    ' Fouer objects to handle frames
    Private _FrameChain As New List(Of System.Windows.Forms.PictureBox)
    ''' <summary>
    ''' Strip that holds all five pages side by side. Its Left is the scroll position: 0 for the
    ''' first page, and minus a page's Left for any other page once the tray is anchored.
    ''' </summary>
    Private _FrameTray As System.Windows.Forms.PictureBox

    ' Fouer objects to handle scrolling
    Private WithEvents _ScrollTimer As New System.Windows.Forms.Timer
    Private _ScrollOffSetStatus As Integer = 1
    ''' <summary>
    ''' -1 moves the tray left toward later pages (Next) and 1 moves it right toward earlier pages
    ''' (Previous). GetNextScrollStep multiplies its distance by this sign, and
    ''' AncorCurrentFrameIfPossible chooses its snapping rule from it.
    ''' </summary>
    Private _ScrollDirection As Integer = 1

    ' Forum objects
    Private _CurrentFrameIndex As Integer

    ' IEC button
    Private WithEvents _IEEEButton As VeltaNoQuickSetupSelectionButton
    ''' <summary>
    ''' Choosing this standard removes the numbering page from FrameChain. The IEEE and
    ''' Australian/NZ buttons both put it back.
    ''' </summary>
    Private WithEvents _IECButton As VeltaNoQuickSetupSelectionButton
    Private WithEvents _AusButton As VeltaNoQuickSetupSelectionButton

    ' Numbering Buttons
    Private WithEvents _StandardCoordinatesButton As VeltaNoQuickSetupSelectionButton
    ''' <summary>
    ''' On the numbering page. SaveProcessResults stores RungNumbering when this button is clicked
    ''' and Standard in every other case.
    ''' </summary>
    Private WithEvents _RungNumberingButton As VeltaNoQuickSetupSelectionButton

    ' Company Info
    Private _LogoSelector As VeltaNoQuickSetupLogoSelector
    ''' <summary>
    ''' Text boxes on the company page. SaveProcessResults copies their Text values into SetupResult
    ''' as they are.
    ''' </summary>
    Private _CompanyNameTextBox As VeltaNoQuickSetupTextBox
    Private _StreetAddressTextBox As VeltaNoQuickSetupTextBox
    Private _CityTextBox As VeltaNoQuickSetupTextBox
    Private _EmailTextBox As VeltaNoQuickSetupTextBox
    Private _PhoneNumberTextBox As VeltaNoQuickSetupTextBox

    ' To be defined
    Private _SetupSesults As ElviNo.VeltaNoQuickSetupResults = Nothing

    ''' <summary>
    ''' Direct references to the numbering, company and final pages. These pages are needed by
    ''' identity because their positions in FrameChain shift when the numbering page is removed or
    ''' reinserted.
    ''' </summary>
    Private _NumberingFrame As PictureBox
    Private _CompanyInfoFrame As PictureBox
    Private _FinalFrame As PictureBox
    ''' <summary>
    ''' Gap in pixels between the client edge and the rounded border drawn by Draw.
    ''' </summary>
    Private _MarginOffSet As Integer = 10
    ''' <summary>
    ''' Extra indent of the separator lines inside the border. The header label and icon are placed
    ''' from the same sum, 10 + 15 = 25.
    ''' </summary>
    Private _InsideMarginOffSet As Integer = 15

    ' Fouer objects to handle drawing
    Private Property ButtonsTray As VeltaNoButtonsTray
    ''' <summary>
    ''' Created together with the form, but added to Controls and positioned in
    ''' SetDimensionsAndPositions.
    ''' </summary>
    Private _HeaderLabel As New VeltaNoFormHeaderLabel
    Private _QuickSetupStartPictureBox As New System.Windows.Forms.PictureBox
    Private _QuickSetupDonePictureBox As New System.Windows.Forms.PictureBox

    ''' <summary>
    ''' Stays True until the user moves past the last page. While it is True, FormClosing asks for
    ''' confirmation, so both the Cancel button and the title-bar close prompt first.
    ''' </summary>
    Private _Cancelled As Boolean = True

    ' -----------
    ' CONSTRUCTOR
    ' -----------

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DoubleBuffered = True
        ' Scaling is turned off because pages, buttons and labels are placed at fixed pixel
        ' positions throughout this class.
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.None

        ' Main form attributes
        Me.Icon = My.Resources.VeltaNoLogoIconFilled
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
        ' The size must be set before initialiseCenterPictureBox, which takes the center box from
        ' Width and DisplayRectangle.Height. At 900, Width - 65 gives an 835-pixel center box, and
        ' every page has that width.
        Me.Width = 900
        Me.Height = 576
        Me.BackColor = Color.FromArgb(255, 248, 251, 224)
        Me.StartPosition = FormStartPosition.CenterScreen
        ' TopMost is lowered and restored in FormClosing around the modal confirmation box.
        Me.TopMost = True
        Me.KeyPreview = True

        ' Draw the center picturebox
        initialiseCenterPictureBox()

        ' Initialise the progress buttons
        _NextButton = New VeltaNoQuickSetupProgressButton("NEXT", VeltaNoQuickSetupProgressButton.ButtonTypes.Right, Me.CenterPictureBox)
        ' The center box is passed to both progress buttons. The frame tray stops 75 pixels above
        ' the center box's bottom, so the pages leave that band uncovered.
        _PreviousButton = New VeltaNoQuickSetupProgressButton("PREVIOUS", VeltaNoQuickSetupProgressButton.ButtonTypes.Left, Me.CenterPictureBox)
        Me.PreviousButton.Visible = False

        ' Initialise the srolling timer
        _ScrollTimer.Interval = 30

        ' Window caption. The header text "Quick Setup" is set separately in
        ' SetDimensionsAndPositions.
        Me.Text = "VeltaNo Electrical"

        ' Initialise the button tray and declare create the cancel button
        Dim _NameList As New List(Of String)
        ' The tray gets a single "Cancel" entry. ProcessButtonClick matches this same string, so
        ' renaming it here requires the same change there.
        _NameList.Add("Cancel")
        Me.ButtonsTray = New VeltaNoButtonsTray(Me, _NameList, False, True)

    End Sub

    ' ----------
    ' PROPERTIES
    ' ----------

    Public ReadOnly Property SetupResult As ElviNo.VeltaNoQuickSetupResults
        Get
            ' Filled only by SaveProcessResults. If the wizard is cancelled, it keeps whatever a
            ' new VeltaNoQuickSetupResults holds.
            Return _SetupResult
        End Get
    End Property

    ' Main objects of the display
    Private ReadOnly Property CenterPictureBox As System.Windows.Forms.PictureBox
        Get
            Return _CenterPictureBox
        End Get
    End Property

    Private ReadOnly Property FormContourPath As Drawing2D.GraphicsPath
        Get
            ' Built once from the current DisplayRectangle, inset by one pixel at the left and
            ' with corner radius 28. It is not rebuilt on later size changes.
            If _FormContourPath Is Nothing Then

                Dim FormContourRect As New Rectangle
                FormContourRect.X = 1
                FormContourRect.Y = 0
                FormContourRect.Width = Me.DisplayRectangle.Width - 2
                FormContourRect.Height = Me.DisplayRectangle.Height - 1
                _FormContourPath = VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(FormContourRect, 28)

            End If
            Return _FormContourPath
        End Get
    End Property

    Private ReadOnly Property CenterPictureBoxContourPath As Drawing2D.GraphicsPath
        Get
            ' Built on first read from the center box's current DisplayRectangle and not rebuilt
            ' afterwards.
            If _CenterPictureBoxContourPath Is Nothing Then

                Dim CenterPictureBoxContourRect As New Rectangle
                CenterPictureBoxContourRect.X = 0
                CenterPictureBoxContourRect.Y = 0
                CenterPictureBoxContourRect.Width = Me.CenterPictureBox.DisplayRectangle.Width - 1
                CenterPictureBoxContourRect.Height = Me.CenterPictureBox.DisplayRectangle.Height - 1
                _CenterPictureBoxContourPath = New Drawing2D.GraphicsPath
                _CenterPictureBoxContourPath.AddRectangle(CenterPictureBoxContourRect)

            End If
            Return _CenterPictureBoxContourPath
        End Get
    End Property

    'Section change buttons
    Private ReadOnly Property PreviousButton As VeltaNoQuickSetupProgressButton
        Get
            Return _PreviousButton
        End Get
    End Property

    Private ReadOnly Property NextButton As VeltaNoQuickSetupProgressButton
        Get
            Return _NextButton
        End Get
    End Property

    ' Fouer objects to handle frames
    Private ReadOnly Property FrameChain As List(Of System.Windows.Forms.PictureBox)
        Get
            Return _FrameChain
        End Get
    End Property

    Private ReadOnly Property FrameTray As System.Windows.Forms.PictureBox
        Get
            Return _FrameTray
        End Get
    End Property

    ' Fouer objects to handle scrolling
    Private ReadOnly Property ScrollTimer As System.Windows.Forms.Timer
        Get
            Return _ScrollTimer
        End Get
    End Property

    Private Property ScrollOffSetStatus() As Integer
        Get
            Return _ScrollOffSetStatus
        End Get
        Set(ByVal value As Integer)
            _ScrollOffSetStatus = value
        End Set
    End Property

    Private Property ScrollDirection() As Integer
        Get
            Return _ScrollDirection
        End Get
        Set(ByVal value As Integer)
            _ScrollDirection = value
        End Set
    End Property

    Private Property CurrentFrameIndex() As Integer
        Get
            Return _CurrentFrameIndex
        End Get
        Set(value As Integer)
            _CurrentFrameIndex = value
        End Set
    End Property

    Private ReadOnly Property CurrentFrame() As System.Windows.Forms.PictureBox
        Get
            ' Indexes the current chain, not the original five pages. After an IEC choice, index 2
            ' is the company page rather than the numbering page.
            Return FrameChain.Item(CurrentFrameIndex)
        End Get
    End Property

    ' IEC button
    Private ReadOnly Property IEEEButton As VeltaNoQuickSetupSelectionButton
        Get
            Return _IEEEButton
        End Get
    End Property

    Private ReadOnly Property IECButton As VeltaNoQuickSetupSelectionButton
        Get
            Return _IECButton
        End Get
    End Property

    Private ReadOnly Property AusButton As VeltaNoQuickSetupSelectionButton
        Get
            Return _AusButton
        End Get
    End Property

    ' Numbering Buttons
    Private ReadOnly Property StandardCoordinatesButton As VeltaNoQuickSetupSelectionButton
        Get
            Return _StandardCoordinatesButton
        End Get
    End Property

    Private ReadOnly Property RungNumberingButton As VeltaNoQuickSetupSelectionButton
        Get
            Return _RungNumberingButton
        End Get
    End Property

    ' Company Info
    Private ReadOnly Property LogoSelector As VeltaNoQuickSetupLogoSelector
        Get
            Return _LogoSelector
        End Get
    End Property

    Private ReadOnly Property CompanyNameTextBox As VeltaNoQuickSetupTextBox
        Get
            Return _CompanyNameTextBox
        End Get
    End Property

    Private ReadOnly Property StreetAddressTextBox As VeltaNoQuickSetupTextBox
        Get
            Return _StreetAddressTextBox
        End Get
    End Property

    Private ReadOnly Property CityTextBox As VeltaNoQuickSetupTextBox
        Get
            Return _CityTextBox
        End Get
    End Property

    Private ReadOnly Property EmailTextBox As VeltaNoQuickSetupTextBox
        Get
            Return _EmailTextBox
        End Get
    End Property

    Private ReadOnly Property PhoneNumberTextBox As VeltaNoQuickSetupTextBox
        Get
            Return _PhoneNumberTextBox
        End Get
    End Property

    ' To be defined
    Public ReadOnly Property SetupSesults As ElviNo.VeltaNoQuickSetupResults
        Get
            Return _SetupSesults
        End Get
    End Property

    Private ReadOnly Property NumberingFrame As PictureBox
        Get
            Return _NumberingFrame
        End Get
    End Property

    Private ReadOnly Property CompanyInfoFrame As PictureBox
        Get
            Return _CompanyInfoFrame
        End Get
    End Property

    Private ReadOnly Property FinalFrame As PictureBox
        Get
            Return _FinalFrame
        End Get
    End Property

    Private ReadOnly Property MarginOffSet As Integer
        Get
            Return _MarginOffSet
        End Get
    End Property

    Private ReadOnly Property InsideMarginOffSet As Integer
        Get
            Return _InsideMarginOffSet
        End Get
    End Property

    ' Fouer objects to handle drawing
    Private ReadOnly Property HeaderLabel As VeltaNoFormHeaderLabel
        Get
            Return _HeaderLabel
        End Get
    End Property

    Private ReadOnly Property QuickSetupStartPictureBox As System.Windows.Forms.PictureBox
        Get
            Return _QuickSetupStartPictureBox
        End Get
    End Property

    Private ReadOnly Property QuickSetupDonePictureBox As System.Windows.Forms.PictureBox
        Get
            Return _QuickSetupDonePictureBox
        End Get
    End Property

    Public ReadOnly Property Cancelled As Boolean
        Get
            Return _Cancelled
        End Get
    End Property

    ' ---------------
    ' Private methods
    ' ---------------

    Private Sub Draw(ByVal FormGraphics As System.Drawing.Graphics)

        ' Make border of window
        FormGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' Starts from the client rectangle and insets it by MarginOffSet on all four sides. A
        ' client width W gives a border from x = 10 to x = W - 10.
        Dim WindowBorderRect As Rectangle = Me.DisplayRectangle
        WindowBorderRect.X = Me.MarginOffSet
        WindowBorderRect.Width = WindowBorderRect.Width - (2 * Me.MarginOffSet)

        WindowBorderRect.Y = Me.MarginOffSet
        WindowBorderRect.Height = WindowBorderRect.Height - (2 * Me.MarginOffSet)

        Using BorderPen As New Pen(Color.FromArgb(255, 78, 78, 78), 1.0F)

            ' Rounded corners of radius 10. The path and pen are disposable, so each paint creates
            ' and releases them.
            Using WindowBorderPath As Drawing2D.GraphicsPath = VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(WindowBorderRect, 10)

                FormGraphics.DrawPath(BorderPen, WindowBorderPath)

            End Using

        End Using

        ' Draw the separation lines
        Dim LineLeft As Integer
        Dim LineRight As Integer
        Dim LineTop As Integer
        Dim LineBottom As Integer

        ' The lines start 25 pixels in (10 margin + 15 inner indent) and stop 15 pixels inside the
        ' border's right edge, at DisplayRectangle.Width - 25.
        LineLeft = Me.MarginOffSet + Me.InsideMarginOffSet
        LineRight = WindowBorderRect.Right - Me.InsideMarginOffSet
        ' The top line reuses the left offset as its y, so it sits at y = 25. The second line is 8
        ' pixels below the header label's Bottom, so it follows the header whenever the header
        ' moves.
        LineTop = LineLeft
        LineBottom = HeaderLabel.Bottom + 8

        Using LightSepPen As New Pen(Color.FromArgb(255, 120, 120, 120), 1.0F)

            FormGraphics.DrawLine(LightSepPen, LineLeft, LineTop, LineRight, LineTop)
            FormGraphics.DrawLine(LightSepPen, LineLeft, LineBottom, LineRight, LineBottom)

        End Using

        ' Draw the bottom buttons
        Me.ButtonsTray.Draw(FormGraphics)

    End Sub

    ''' <summary>
    ''' Builds the whole wizard UI once: the center box, the tray, five pages in a row, and each
    ''' page's labels, images and inputs. It must run after the form size is fixed and before
    ''' anything reads FrameChain, NumberingFrame or the selection buttons.
    ''' </summary>
    Private Sub initialiseCenterPictureBox()

        ' Set control properties
        _CenterPictureBox = New System.Windows.Forms.PictureBox
        ' The box is added to the form and then sized. Left 25 with Width = form Width - 65 gives
        ' 835 pixels at the 900 default, ending at x = 860.
        Me.Controls.Add(Me._CenterPictureBox)
        Me.CenterPictureBox.Width = Me.Width - 65
        ' Leaves 100 pixels above for the header and separators, and about 60 below for the bottom
        ' button tray.
        Me.CenterPictureBox.Height = Me.DisplayRectangle.Height - 160
        Me.CenterPictureBox.Top = 100
        Me.CenterPictureBox.Left = 25
        Me.CenterPictureBox.BackColor = Color.FromArgb(255, 248, 251, 224)
        Me.CenterPictureBox.BringToFront()
        Me.CenterPictureBox.BorderStyle = BorderStyle.None

        ' Set the TrayControl object and its properties
        _FrameTray = New System.Windows.Forms.PictureBox
        ' The tray is a child of the center box, so sliding its Left moves every page together and
        ' clips them to the box.
        Me.CenterPictureBox.Controls.Add(Me.FrameTray)
        Me.FrameTray.BackColor = Color.Transparent
        Me.FrameTray.Top = 0
        Me.FrameTray.Left = 0
        Me.FrameTray.Width = CenterPictureBox.Width
        ' The tray, and with it each page, is 75 pixels shorter than the center box.
        Me.FrameTray.Height = Me.CenterPictureBox.Height - 75
        Me.FrameTray.BorderStyle = BorderStyle.None

        ' Set frames
        For Index As Integer = 0 To 4

            ' Pages are added to FrameChain and to the tray in the same order, so while the chain
            ' is unchanged, index i is the i-th page from the left.
            Dim Frame As New System.Windows.Forms.PictureBox

            ' Items are added to the list
            Me.FrameChain.Add(Frame)

            ' The new item is added to the FrameTray
            Me.FrameTray.Controls.Add(Frame)
            Frame.BackColor = Color.Transparent
            Frame.Width = CenterPictureBox.Width
            Frame.Top = 0
            If Index = 0 Then
                Frame.Left = 0
            Else
                ' Each page starts at the previous page's Right, and the tray is widened to the
                ' last page's Right. With 835-pixel pages, the five pages start at 0, 835, 1670,
                ' 2505 and 3340, and the tray ends at 4175.
                Frame.Left = FrameChain(Index - 1).Right
                FrameTray.Width = Frame.Right
            End If
            Frame.Height = Me.FrameTray.Height

        Next

        ' Set text characteristics
        Dim TextColor As Color = Color.FromArgb(255, 78, 78, 78)
        Dim _TextFontSize As Single = VeltaNoCommonControlTools.GetRescaledFontSize(14.0)
        Dim _FormTextFont As New Font("Calibri", _TextFontSize, FontStyle.Regular)
        _TextFontSize = VeltaNoCommonControlTools.GetRescaledFontSize(16.0)
        Dim _TitleFormTextFont As New Font("Calibri", _TextFontSize, FontStyle.Bold)
        ' Shared top position for the title label of every page.
        Dim TextTop As Integer = 40
        Dim MonthFont As Font

        ' Intro Text
        With FrameChain(0)

            Dim IntroLabel As New Windows.Forms.Label
            .Controls.Add(IntroLabel)
            IntroLabel.UseCompatibleTextRendering = True
            IntroLabel.BackColor = Me.CenterPictureBox.BackColor
            IntroLabel.BorderStyle = BorderStyle.None
            IntroLabel.AutoSize = True
            IntroLabel.Font = _TitleFormTextFont
            IntroLabel.ForeColor = TextColor
            IntroLabel.Text = "The following process will help you setup your" & vbNewLine & "VeltaNo environment." & vbNewLine & "(Set IEC or IEEE symbols, Title block logo, ...)"
            IntroLabel.Top = TextTop
            IntroLabel.UseCompatibleTextRendering = False
            IntroLabel.Left = 5

            ' Faire le Setup Start
            .Controls.Add(Me.QuickSetupStartPictureBox)
            ' Square 250 x 250 start image to the right of the intro text, at (550, 30).
            Me.QuickSetupStartPictureBox.Width = 250
            Me.QuickSetupStartPictureBox.Height = Me.QuickSetupStartPictureBox.Width
            Me.QuickSetupStartPictureBox.Left = 550
            Me.QuickSetupStartPictureBox.Top = 30

            ' Corrigeons la BackgroundImage, afin que toute l'image soit visible dans le PictureBox
            Me.QuickSetupStartPictureBox.BackgroundImageLayout = Windows.Forms.ImageLayout.Stretch
            Me.QuickSetupStartPictureBox.BackgroundImage = My.Resources.QuickSetupStartImage
        End With

        ' Symbol choice frame
        With FrameChain(1)

            ' Set a descriptive label
            Dim DescriptionLabel As New Windows.Forms.Label
            .Controls.Add(DescriptionLabel)
            DescriptionLabel.BackColor = Me.CenterPictureBox.BackColor
            DescriptionLabel.BorderStyle = BorderStyle.None
            DescriptionLabel.AutoSize = True
            DescriptionLabel.Font = _TitleFormTextFont
            DescriptionLabel.ForeColor = TextColor
            DescriptionLabel.Text = "Specify the symbol standard you wish to use:"
            DescriptionLabel.Top = TextTop
            DescriptionLabel.UseCompatibleTextRendering = False
            ' CenterControl needs the label already parented and sized. AutoSize sets its Width
            ' from the Text and Font assigned above, so this call must stay after them.
            Me.CenterControl(DescriptionLabel)

            ' Create the buttons
            Me._IEEEButton = New VeltaNoQuickSetupSelectionButton(FrameChain(1), My.Resources.IEEEExample)
            ' The three symbol buttons sit at Left 80, 340 and 600, all at Top 80.
            Me._IEEEButton.Left = 80
            Me._IEEEButton.Top = 80

            Me._IECButton = New VeltaNoQuickSetupSelectionButton(FrameChain(1), My.Resources.IECExample)
            Me._IECButton.Left = 340
            Me._IECButton.Top = 80

            Me._AusButton = New VeltaNoQuickSetupSelectionButton(FrameChain(1), My.Resources.AusExample)
            Me._AusButton.Left = 600
            Me._AusButton.Top = 80

            ' Assign Partners
            Me.IEEEButton.CounterButtons.Add(Me.IECButton)
            ' Each symbol button lists the other two in CounterButtons, so the relation is
            ' symmetric. The two numbering buttons are paired the same way below.
            Me.IEEEButton.CounterButtons.Add(Me.AusButton)
            Me.IECButton.CounterButtons.Add(Me.IEEEButton)
            Me.IECButton.CounterButtons.Add(Me.AusButton)
            Me.AusButton.CounterButtons.Add(Me.IEEEButton)
            Me.AusButton.CounterButtons.Add(Me.IECButton)

            ' Create Descriptive Labels
            MonthFont = New Font("Calibri", VeltaNoCommonControlTools.GetRescaledFontSize(20.0), FontStyle.Regular)

            ' MonthFont, set just above, is reused for the captions on the numbering page, so that
            ' page depends on this block running first.
            Dim IEEELabel As New Windows.Forms.Label
            .Controls.Add(IEEELabel)
            IEEELabel.BackColor = Me.CenterPictureBox.BackColor
            IEEELabel.BorderStyle = BorderStyle.None
            IEEELabel.AutoSize = True
            IEEELabel.Font = MonthFont
            IEEELabel.ForeColor = TextColor
            IEEELabel.Text = "IEEE"
            IEEELabel.Top = Me.IEEEButton.Bottom + 5
            ' Each caption is centered under its button. For example, a 200-pixel button at Left
            ' 80 with a 60-pixel label gives Left = 80 + 70 = 150. The label's Width is already
            ' valid here because AutoSize sized it from Text and Font.
            IEEELabel.Left = Me.IEEEButton.Left + CInt((Me.IEEEButton.Width - IEEELabel.Width) / 2.0)
            IEEELabel.UseCompatibleTextRendering = False

            Dim IECLabel As New Windows.Forms.Label
            .Controls.Add(IECLabel)
            IECLabel.BackColor = Me.CenterPictureBox.BackColor
            IECLabel.BorderStyle = BorderStyle.None
            IECLabel.AutoSize = True
            IECLabel.Font = MonthFont
            IECLabel.ForeColor = TextColor
            IECLabel.Text = "IEC"
            IECLabel.Top = Me.IECButton.Bottom + 5
            IECLabel.Left = Me.IECButton.Left + CInt((Me.IECButton.Width - IECLabel.Width) / 2.0)
            IECLabel.UseCompatibleTextRendering = False

            Dim AusLabel As New Windows.Forms.Label
            .Controls.Add(AusLabel)
            AusLabel.BackColor = Me.CenterPictureBox.BackColor
            AusLabel.BorderStyle = BorderStyle.None
            AusLabel.AutoSize = True
            AusLabel.Font = MonthFont
            AusLabel.ForeColor = TextColor
            AusLabel.Text = "Australian/NZ"
            AusLabel.Top = Me.AusButton.Bottom + 5
            AusLabel.Left = Me.AusButton.Left + CInt((Me.AusButton.Width - AusLabel.Width) / 2.0)
            AusLabel.UseCompatibleTextRendering = False

        End With

        ' Title block numbering
        With FrameChain(2)

            ' Set a descriptive label
            Dim DescriptionLabel As New Windows.Forms.Label
            .Controls.Add(DescriptionLabel)
            DescriptionLabel.BackColor = Me.CenterPictureBox.BackColor
            DescriptionLabel.BorderStyle = BorderStyle.None
            DescriptionLabel.AutoSize = True
            DescriptionLabel.Font = _TitleFormTextFont
            DescriptionLabel.ForeColor = TextColor
            DescriptionLabel.Text = "Indicate which title block coordinates you wish to use:"
            DescriptionLabel.Top = TextTop
            DescriptionLabel.UseCompatibleTextRendering = False
            Me.CenterControl(DescriptionLabel)

            ' Store the numbering Frame
            Me._NumberingFrame = FrameChain(2)

            ' Create the buttons
            Me._StandardCoordinatesButton = New VeltaNoQuickSetupSelectionButton(FrameChain(2), My.Resources.StandardTBCoordinates)
            ' The two coordinate buttons sit at Left 150 and 530, both at Top 80.
            Me.StandardCoordinatesButton.Left = 150
            Me.StandardCoordinatesButton.Top = 80

            Me._RungNumberingButton = New VeltaNoQuickSetupSelectionButton(FrameChain(2), My.Resources.RungNbTBCoordinates)
            Me.RungNumberingButton.Left = 530
            Me.RungNumberingButton.Top = 80

            ' Assign Partners
            Me.StandardCoordinatesButton.CounterButtons.Add(Me.RungNumberingButton)
            Me.RungNumberingButton.CounterButtons.Add(Me.StandardCoordinatesButton)

            ' Create Descriptive Labels
            Dim StandardLabel As New Windows.Forms.Label
            .Controls.Add(StandardLabel)
            StandardLabel.BackColor = Me.CenterPictureBox.BackColor
            StandardLabel.BorderStyle = BorderStyle.None
            StandardLabel.AutoSize = True
            StandardLabel.Font = MonthFont
            StandardLabel.ForeColor = TextColor
            StandardLabel.Text = "Standard"
            StandardLabel.Top = Me.StandardCoordinatesButton.Bottom + 5
            StandardLabel.Left = Me.StandardCoordinatesButton.Left + CInt((Me.StandardCoordinatesButton.Width - StandardLabel.Width) / 2.0)
            StandardLabel.UseCompatibleTextRendering = False

            Dim RungNumberingLabel As New Windows.Forms.Label
            .Controls.Add(RungNumberingLabel)
            RungNumberingLabel.BackColor = Me.CenterPictureBox.BackColor
            RungNumberingLabel.BorderStyle = BorderStyle.None
            RungNumberingLabel.AutoSize = True
            RungNumberingLabel.Font = MonthFont
            RungNumberingLabel.ForeColor = TextColor
            RungNumberingLabel.Text = "Rung numbering"
            RungNumberingLabel.Top = Me.RungNumberingButton.Bottom + 5
            RungNumberingLabel.Left = Me.RungNumberingButton.Left + CInt((Me.RungNumberingButton.Width - RungNumberingLabel.Width) / 2.0)
            RungNumberingLabel.UseCompatibleTextRendering = False

        End With

        ' Company info
        With FrameChain(3)

            ' Add title to frame
            Dim DescriptionLabel As New Windows.Forms.Label
            .Controls.Add(DescriptionLabel)
            DescriptionLabel.BackColor = Me.CenterPictureBox.BackColor
            DescriptionLabel.BorderStyle = BorderStyle.None
            DescriptionLabel.AutoSize = True
            DescriptionLabel.Font = _TitleFormTextFont
            DescriptionLabel.ForeColor = TextColor
            DescriptionLabel.Text = "Enter your company information:"
            DescriptionLabel.Top = TextTop
            DescriptionLabel.UseCompatibleTextRendering = False
            Me.CenterControl(DescriptionLabel)

            ' Store the information frame
            Me._CompanyInfoFrame = FrameChain(3)

            ' Create the company name textbox
            Me._CompanyNameTextBox = New VeltaNoQuickSetupTextBox(FrameChain(3), Me.CenterPictureBox.BackColor, "Company name", 300, _
                        VeltaNoCommonControlTools.GetRescaledFontSize(15.0))
            Me.CompanyNameTextBox.Left = 200
            ' The name box is placed from the page's bottom at Top = page height - 170. The other
            ' four boxes stack below it with 5-pixel gaps and reuse its Left and its Width read
            ' back after construction.
            Me.CompanyNameTextBox.Top = CompanyInfoFrame.Height - 170

            ' Create the street address textbox
            Me._StreetAddressTextBox = New VeltaNoQuickSetupTextBox(FrameChain(3), Me.CenterPictureBox.BackColor, "Street address", Me.CompanyNameTextBox.Width, _
                        VeltaNoCommonControlTools.GetRescaledFontSize(11.0))
            Me.StreetAddressTextBox.Left = Me.CompanyNameTextBox.Left
            Me.StreetAddressTextBox.Top = CompanyNameTextBox.Bottom + 5

            ' Create the city textbox
            Me._CityTextBox = New VeltaNoQuickSetupTextBox(FrameChain(3), Me.CenterPictureBox.BackColor, "City", Me.CompanyNameTextBox.Width, _
                        VeltaNoCommonControlTools.GetRescaledFontSize(11.0))
            Me.CityTextBox.Left = Me.CompanyNameTextBox.Left
            Me.CityTextBox.Top = StreetAddressTextBox.Bottom + 5

            ' Create the email textbox
            Me._EmailTextBox = New VeltaNoQuickSetupTextBox(FrameChain(3), Me.CenterPictureBox.BackColor, "Email", Me.CompanyNameTextBox.Width, _
                        VeltaNoCommonControlTools.GetRescaledFontSize(11.0))
            Me.EmailTextBox.Left = CompanyNameTextBox.Left
            Me.EmailTextBox.Top = CityTextBox.Bottom + 5

            ' Create the phone number textbox
            Me._PhoneNumberTextBox = New VeltaNoQuickSetupTextBox(FrameChain(3), Me.CenterPictureBox.BackColor, "Phone number", Me.CompanyNameTextBox.Width, _
                        VeltaNoCommonControlTools.GetRescaledFontSize(11.0))
            Me.PhoneNumberTextBox.Left = CompanyNameTextBox.Left
            Me.PhoneNumberTextBox.Top = EmailTextBox.Bottom + 5
            ' The page's own background image is zoomed to fit behind the inputs.
            .BackgroundImageLayout = ImageLayout.Zoom
            .BackgroundImage = My.Resources.TitleBlockInfo

            ' Create the logo selector
            Me._LogoSelector = New VeltaNoQuickSetupLogoSelector(FrameChain(3))
            ' The logo selector sits at the name box's top, 20 pixels to the right of the boxes'
            ' column.
            LogoSelector.Top = Me.CompanyNameTextBox.Top
            LogoSelector.Left = Me.CompanyNameTextBox.Right + 20

        End With


        ' Faire le Setup End
        With FrameChain(4)

            ' Add title to frame
            Dim DescriptionLabel As New Windows.Forms.Label
            .Controls.Add(DescriptionLabel)
            DescriptionLabel.BackColor = Me.CenterPictureBox.BackColor
            DescriptionLabel.BorderStyle = BorderStyle.None
            DescriptionLabel.AutoSize = True
            DescriptionLabel.Font = _TitleFormTextFont
            DescriptionLabel.ForeColor = TextColor
            DescriptionLabel.Text = "All done and ready to go!"
            DescriptionLabel.Top = TextTop
            DescriptionLabel.UseCompatibleTextRendering = False
            ' Left-aligned at 5 like the intro title, not centered like the middle pages.
            DescriptionLabel.Left = 5
            ' Store a reference of the last frame
            Me._FinalFrame = FrameChain(4)

            ' Square 200 x 200 image at (525, 50), stretched so the whole image fits.
            .Controls.Add(Me.QuickSetupDonePictureBox)
            Me.QuickSetupDonePictureBox.Width = 200
            Me.QuickSetupDonePictureBox.Height = Me.QuickSetupDonePictureBox.Width
            Me.QuickSetupDonePictureBox.Left = 525
            Me.QuickSetupDonePictureBox.Top = 50

            ' Corrigeons la BackgroundImage, afin que toute l'image soit visible dans le PictureBox
            Me.QuickSetupDonePictureBox.BackgroundImageLayout = Windows.Forms.ImageLayout.Stretch
            Me.QuickSetupDonePictureBox.BackgroundImage = My.Resources.Done

        End With

    End Sub

    ''' <summary>
    ''' Centers horizontally within the parent. The control must already have a Parent. For example,
    ''' a parent 835 wide and a control 435 wide give Left = 200.
    ''' </summary>
    Private Sub CenterControl(ByVal SourceControl As System.Windows.Forms.Control)

        ' This sub is used to center control on their x-axis

        SourceControl.Left = CInt((SourceControl.Parent.Width - SourceControl.Width) / 2.0)

    End Sub

    Private Sub DrawCenterPictureBox(CenterPictureBoxGraphics As System.Drawing.Graphics)

        ' Draw the contour
        CenterPictureBoxGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' Draw the bottom line
        Using LinePen As New Pen(Color.FromArgb(255, 120, 120, 120), 1.0F)

            Dim LeftPoint As New Point(1, CenterPictureBox.Height - 2)
            Dim RightPoint As New Point(CenterPictureBox.Width - 1, CenterPictureBox.Height - 2)
            CenterPictureBoxGraphics.DrawLine(LinePen, LeftPoint, RightPoint)

        End Using

    End Sub

    ''' <summary>
    ''' The step size is the tray's distance to the nearer page boundary, capped at 60. Motion
    ''' therefore starts slowly, runs at 60 pixels per tick, and slows into the target. Going Next
    ''' from Left 0 with 835-pixel pages, the steps are 5, 5, 10, 20, 40, then 60 per tick. At Left
    ''' -800 the nearer distance is 35, which lands exactly on -835.
    ''' </summary>
    Private Function GetNextScrollStep() As Integer

        ' The next step is dependant upon the closestmost control

        ' Get the distance between the CenterSide of the CenterPictureBox and the Left of the FrameTray
        Dim LeftDistance As Integer = Math.Abs(FrameTray.Left Mod CenterPictureBox.Width)
        Dim RightDistance As Integer = Math.Abs((FrameTray.Left + CenterPictureBox.Width) Mod CenterPictureBox.Width)

        ' Inits
        If LeftDistance = 0 Then
            LeftDistance = 5
            RightDistance = 5
        End If

        ' Get the NextScroll
        Dim MinDistance As Integer
        If LeftDistance < RightDistance Then
            MinDistance = LeftDistance
        Else
            MinDistance = RightDistance
        End If

        ' Caps the speed at 60 pixels per 30 ms tick.
        If MinDistance > 60 Then MinDistance = 60

        ' Now take the direction into account
        Return MinDistance * ScrollDirection

    End Function

    ''' <summary>
    ''' Runs after each scroll step and decides whether the tray is close enough to the target page
    ''' to snap onto it. If it snaps, it sets the navigation buttons for that page. Returning False
    ''' makes ScrollFrames restart the timer.
    ''' </summary>
    Private Function AncorCurrentFrameIfPossible() As Boolean

        ' As soon as the difference between the current pos of the frametray and its desired position is
        ' stable, lock the frametray for the next scroll
        Select Case ScrollDirection
            Case -1
                ' If the variation between the scroll distance and the location of the currently selected frame
                ' is larger than 40, its means the scroll hasn't finished its work, so no anchoring is allowed
                ' ScrollOffSetStatus will always be equal to 1

                Dim CanBeAnchored As Boolean = False

                ' Detect if the difference between the most recent scroll step and the current location 
                ' of the frame tray is small enough to allow anchoring
                If Math.Abs(Math.Abs(FrameTray.Left) - CurrentFrame.Left) <= 40 Then CanBeAnchored = True

                ' Detect if the current frame is still the closest control to the center, and allow anchoring
                If (Math.Abs(FrameTray.Left) - CurrentFrame.Left) > 0 Then CanBeAnchored = True

                If CanBeAnchored Then

                    ' Anchor the frame tray
                    FrameTray.Left = -CurrentFrame.Left

                    ' On the symbol page, Next stays hidden until a standard is chosen; the
                    ' selection handlers show it again.
                    If CurrentFrameIndex > 0 Then PreviousButton.Visible = True
                    If CurrentFrameIndex = 1 Then

                        If IEEEButton.ClickedOn = False And IECButton.ClickedOn = False And AusButton.ClickedOn = False Then
                            NextButton.Visible = False
                        End If

                    End If

                    ' Compared by reference because the numbering page's index depends on whether
                    ' it is currently in the chain.
                    If FrameChain(CurrentFrameIndex) Is NumberingFrame Then
                        If StandardCoordinatesButton.ClickedOn = False And RungNumberingButton.ClickedOn = False Then
                            NextButton.Visible = False
                        End If
                    End If

                    ' On the last page, Next becomes the apply button. Clicking it again goes to
                    ' ScrollNext's final branch.
                    If CurrentFrameIndex = FrameChain.Count - 1 Then
                        ' Final Frame
                        NextButton.FinalState = True
                        NextButton.Text = "Apply settings"
                    End If
                    Return True
                Else
                    Return False
                End If
            ' Going Previous, |tray Left| shrinks toward the target's Left. The tray snaps once it
            ' is less than 15 pixels away or past the target.
            Case Else

                ' ScrollOffSetStatus will always be equal to 1

                If ((Math.Abs(FrameTray.Left) - CurrentFrame.Left) < 15) Or (Math.Abs(FrameTray.Left) - CurrentFrame.Left) < 0 Then

                    ' Anchor the frame tray
                    FrameTray.Left = -CurrentFrame.Left

                    ' Leaving the last page backwards turns the apply button back into a plain
                    ' Next.
                    NextButton.FinalState = False
                    NextButton.Text = "NEXT"
                    If CurrentFrameIndex = 1 Then
                        If IEEEButton.ClickedOn = False And IECButton.ClickedOn = False And AusButton.ClickedOn = False Then
                            NextButton.Visible = False
                        Else
                            NextButton.Visible = True
                        End If
                    End If


                    ' On the first page there is nothing to go back to, and Next is always
                    ' allowed.
                    If CurrentFrameIndex = 0 Then
                        PreviousButton.Visible = False
                        NextButton.Visible = True
                    End If

                    Return True

                End If

        End Select
        ' Reached only when the Previous branch has not snapped yet.
        Return False

    End Function

    ''' <summary>
    ''' One animation step: move the tray, try to snap, and start the timer again if the tray has
    ''' not arrived. The tick handler stops the timer before calling here, so the timer keeps
    ''' running only while the tray is still moving.
    ''' </summary>
    Private Sub ScrollFrames()

        ' Get the direction
        Dim ScrollDirectionRatio As Double = Me.ScrollDirection / Math.Abs(Me.ScrollDirection)

        ' Compute the next cursor step
        FrameTray.Left += Me.GetNextScrollStep

        ' Check if the movement can be anchored, or if some work has still to be done with the FrameTray
        If Me.AncorCurrentFrameIfPossible() = False Then Me.ScrollTimer.Start()

    End Sub

    ''' <summary>
    ''' Shortens the chain to intro, symbols, company and final. The company page moves into the
    ''' numbering page's slot (1670 with 835-pixel pages) and the final page follows at 2505. The
    ''' Contains check makes repeated IEC clicks do nothing.
    ''' </summary>
    Private Sub ReactToIECSymbolChoice()

        ' A standard is now chosen, so the symbol page may be left.
        NextButton.Visible = True
        If FrameChain.Contains(NumberingFrame) Then

            ' Reorganise the frames
            FrameChain.Remove(Me.NumberingFrame)
            NumberingFrame.Visible = False
            CompanyInfoFrame.Left = NumberingFrame.Left
            FinalFrame.Left = CompanyInfoFrame.Right

        End If

    End Sub

    ''' <summary>
    ''' Reinserts the numbering page at index 2, restoring the original order. The numbering page's
    ''' own Left never changes, so the company page goes back to 2505 and the final page to 3340.
    ''' The Contains check makes repeated clicks do nothing.
    ''' </summary>
    Private Sub ReactToIEEESymbolChoice()

        NextButton.Visible = True
        If Not FrameChain.Contains(NumberingFrame) Then
            ' Reorganise the frames
            FrameChain.Insert(2, Me.NumberingFrame)
            NumberingFrame.Visible = True
            CompanyInfoFrame.Left = NumberingFrame.Right
            FinalFrame.Left = CompanyInfoFrame.Right
        End If

    End Sub

    Private Sub ScrollNext()

        ' The symbol frame is not left before a standard is chosen, even while the tray still scrolls
        If CurrentFrameIndex = 1 AndAlso IEEEButton.ClickedOn = False And IECButton.ClickedOn = False And AusButton.ClickedOn = False Then Exit Sub

        ' CurrentFrameIndex advances before the tray moves, so a second click during a scroll
        ' targets the page after that. The bound uses the chain's current length: 4 pages after
        ' IEC, 5 otherwise.
        If CurrentFrameIndex < FrameChain.Count - 1 Then

            CurrentFrameIndex += 1
            Me.ScrollDirection = -1
            Me.ScrollFrames()

        Else

            ' This is the end of the process
            ' Save all the inputed parameters as a result
            Me.SaveProcessResults()
            ' Cleared after saving and before Close, so FormClosing lets the close proceed without
            ' a prompt.
            Me._Cancelled = False
            Me.Close()

        End If

    End Sub

    ''' <summary>
    ''' Does nothing on the first page. Otherwise it moves back one page in the current chain and
    ''' starts the scroll.
    ''' </summary>
    Private Sub ScrollPrevious()

        If CurrentFrameIndex > 0 Then

            CurrentFrameIndex -= 1
            Me.ScrollDirection = 1
            Me.ScrollFrames()

        End If

    End Sub

    ''' <summary>
    ''' Called from ScrollNext on the last page. It reads the buttons' ClickedOn states and the text
    ''' boxes directly, not through any page state.
    ''' </summary>
    Private Sub SaveProcessResults()

        ' Mark the process as completed
        SetupResult.ProcessResult = VeltaNoQuickSetupResults.ProcessResults.Completed

        ' Save the SymbolStandard
        ' Select Case True picks the first case whose ClickedOn is True. IEC is checked before
        ' Australian/NZ.
        Select Case True
            Case IECButton.ClickedOn
                SetupResult.SymbolStandard = VeltaNoQuickSetupResults.SymbolStandards.IEC

            Case AusButton.ClickedOn
                SetupResult.SymbolStandard = VeltaNoQuickSetupResults.SymbolStandards.Aus

            Case Else
                SetupResult.SymbolStandard = VeltaNoQuickSetupResults.SymbolStandards.IEEE
        End Select

        ' Save the TB coordinates
        Select Case True
            ' After an IEC choice the numbering page is skipped, so this reflects whatever was
            ' clicked there on an earlier visit, or Standard.
            Case RungNumberingButton.ClickedOn
                SetupResult.TitleBlockCoordinate = VeltaNoQuickSetupResults.TitleBlockCoordinates.RungNumbering

            Case Else
                SetupResult.TitleBlockCoordinate = VeltaNoQuickSetupResults.TitleBlockCoordinates.Standard

        End Select

        ' Save the Title block information
        SetupResult.CompanyName = CompanyNameTextBox.Text
        SetupResult.StreetAddress = StreetAddressTextBox.Text
        SetupResult.City = CityTextBox.Text
        SetupResult.Email = EmailTextBox.Text
        SetupResult.PhoneNumber = PhoneNumberTextBox.Text

        ' Assign the logo, if the logo passed is empty, affect a transparent image
        ' Assign a 200 x 200 logo
        LogoSelector.Width = 200
        LogoSelector.Height = 200

        Select Case True
            ' With no image chosen, the result is a blank 200 x 200 bitmap. Otherwise the chosen
            ' image is fitted into 300 x 300.
            Case (LogoSelector.BackgroundImage Is Nothing)
                SetupResult.Logo = GetTransparentLogo()
            Case Else
                SetupResult.Logo = GetLogoFromLogoSelector()
        End Select

    End Sub

    ''' <summary>
    ''' A new 200 x 200 bitmap with black set as its transparent colour.
    ''' </summary>
    Private Function GetTransparentLogo() As System.Drawing.Image

        ' Get the transparent image
        Dim Logo As Bitmap = New Bitmap(200, 200)
        Logo.MakeTransparent(Color.Black)
        Return Logo

    End Function

    ''' <summary>
    ''' Scales the selector's background image so its longer side becomes 300 and centers it on a
    ''' 300 x 300 bitmap, keeping the aspect ratio. Smaller images are enlarged. For example, a 600
    ''' x 400 image gives ratio 0.5 and a 300 x 200 rectangle at (0, 50).
    ''' </summary>
    Private Function GetLogoFromLogoSelector() As System.Drawing.Image

        ' This method retrieves the content of the background image of the logo selector
        Dim DesiredWidth As Integer = 300
        Dim SrcImage As Drawing.Image = LogoSelector.BackgroundImage
        Dim ResultedImage As New Bitmap(DesiredWidth, DesiredWidth)

        ' Get the ratio. Priority is the side with the greater length
        Dim Ratio As Double
        Select Case True

            ' Ties go to the width. A 150 x 150 image gives ratio 2 and fills the whole 300 x 300
            ' bitmap.
            Case (SrcImage.Width >= SrcImage.Height)
                Ratio = DesiredWidth / SrcImage.Width
            Case Else
                Ratio = DesiredWidth / SrcImage.Height

        End Select

        ' Create the destination rectangle
        Dim ContentRect As New Rectangle
        ' Double results are converted implicitly to Integer on assignment. A 500 x 200 image
        ' gives ratio 0.6, then 300 x 120 at Y = 90.
        ContentRect.Width = SrcImage.Width * Ratio
        ContentRect.Height = SrcImage.Height * Ratio
        ContentRect.X = (DesiredWidth - ContentRect.Width) / 2.0
        ContentRect.Y = (DesiredWidth - ContentRect.Height) / 2.0

        ' Draw the new image and its properties to the the bitmap
        Using GR As Drawing.Graphics = Drawing.Graphics.FromImage(ResultedImage)
            ' Only the centered rectangle is drawn on. The rest of the new bitmap keeps its
            ' initial pixels.
            GR.DrawImage(SrcImage, ContentRect)
        End Using

        Return ResultedImage

    End Function

    ''' <summary>
    ''' Runs on each SizeChanged. It places the header below the top separator and a square settings
    ''' icon at the header's right.
    ''' </summary>
    Private Sub SetDimensionsAndPositions()

        ' The picturebox
        IdeaIconPicturebox.Height = HeaderLabel.Height
        IdeaIconPicturebox.Width = IdeaIconPicturebox.Height
        IdeaIconPicturebox.Top = HeaderLabel.Top - 5
        IdeaIconPicturebox.BackgroundImageLayout = ImageLayout.Stretch
        IdeaIconPicturebox.BackgroundImage = My.Resources.SettingBig
        ' The icon's right edge ends 7 pixels inside the separator lines' end at
        ' DisplayRectangle.Width - 25.
        IdeaIconPicturebox.Left = ((Me.DisplayRectangle.Width - Me.MarginOffSet - Me.InsideMarginOffSet) - IdeaIconPicturebox.Width) - 7

        'HeaderLabel
        Me.Controls.Add(Me.HeaderLabel)
        HeaderLabel.ForeColor = Color.FromArgb(255, 183, 0, 0)
        HeaderLabel.Top = 40
        ' Left = 10 + 15 - 7 = 18, which is 7 pixels left of where the separator lines start,
        ' mirroring the icon on the right.
        HeaderLabel.Left = Me.MarginOffSet + Me.InsideMarginOffSet - 7
        HeaderLabel.Width = Me.Width - 200
        HeaderLabel.HeaderText = "Quick Setup"

    End Sub

    ''' <summary>
    ''' Matches the tray button by its Prompt text. "Cancel" is the only case, so any other prompt
    ''' is ignored.
    ''' </summary>
    Private Sub ProcessButtonClick(ByVal [ClickedButton] As VeltaNoButton)

        ' Process what has to be done upon a clcik on a button
        Select Case [ClickedButton].Prompt

            Case "Cancel"
                Me.ProcessCloseButtonClick()

        End Select

    End Sub

    Private Sub ProcessCloseButtonClick()

        ' This routine  is identical to the event of clicking on the Close button, but does not close
        ' the child form before closing the parent. The form will abort, and the event ChildFormClosed
        ' will never be triggered
        Me.Close()

    End Sub

    ' --------------
    ' Events Methods
    ' --------------

    Private Sub VeltaNoQuickSetupForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' Return if the process was completed
        If Me.Cancelled = False Then
            ' A completed run sets Cancelled to False in ScrollNext before calling Close, so it
            ' skips the prompt.
            Exit Sub
        End If

        ' The text uses <p> paragraph markers and is passed unchanged to the box.
        Dim Message As String = "<p>Closing this window will cancel the quick setup process, and VeltaNo Electrical will run using default settings.</p>" & _
        "<p>Are you sure you wish to cancel the quick setup?"

        ' Order matters: the response is compared against entry 1 below, so reordering these
        ' changes which choice lets the form close.
        Dim MessageBoxOptionsNames As New List(Of String)
        MessageBoxOptionsNames.Add("Continue setup")
        MessageBoxOptionsNames.Add("Run VeltaNo using current settings")

        Dim Box As New VeltaNoQuickSetupMessageBox(Message, _
                                                  MessageBoxOptionsNames, _
                                                  System.Windows.Forms.MessageBoxIcon.Exclamation)

        ' Get the response of the Messagebox
        Me.TopMost = False 'Possible bug from the windows
        ' While the modal box is shown, the box is topmost and the form is not. The form gets
        ' TopMost back after ShowDialog returns.
        Box.TopMost = True 'Ensure the TopMost propoerty has value
        Box.ShowDialog()
        Box.TopMost = False
        Me.TopMost = True
        ' Mono leaves the form disabled under a box that hides itself instead of closing, and a
        ' disabled form does not close: the setup could neither finish nor be cancelled after.
        Me.Enabled = True

        ' The response is read into a local before the box is disposed.
        Dim Responce As String = Box.Response
        Box.Dispose()

        ' Process the result
        Select Case Responce

            ' Only "Run VeltaNo using current settings" lets the close go ahead.
            Case MessageBoxOptionsNames(1)
                ' Dont stop the close funciton
                ' Reset the variable, as this one led to a bug in the lauch of the form
                Me.IECButton.ClickedOn = False

            ' Any other response continues the setup
            Case Else
                ' Keeps the form open on its current page, with the selections and text left as
                ' they were.
                e.Cancel = True

        End Select

    End Sub

    ''' <summary>
    ''' Clicks on the form surface go to the tray button that MouseMove last recorded under the
    ''' pointer. No hit test is done here.
    ''' </summary>
    Private Sub VeltaNoQuickSetupForm_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown

        ' Depending on the ButtonsTray's MouseOverButtonIndex
        If Not Me.ButtonsTray.MouseOverButton Is Nothing Then

            ' Process the clicking action depending on the currently selected button
            Me.ProcessButtonClick(Me.ButtonsTray.MouseOverButton)

        End If

    End Sub

    Private Sub VeltaNoQuickSetupForm_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove

        ' Update the button under the mouse
        Me.ButtonsTray.SetMouseOverButton(e.Location)

    End Sub

    ''' <summary>
    ''' Repaints the border, separators and bottom button tray on each paint of the form.
    ''' </summary>
    Private Sub QuickSetupForm_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint

        Me.Draw(e.Graphics)

    End Sub

    Private Sub _CenterPictureBox_Paint(sender As Object, e As PaintEventArgs) Handles _CenterPictureBox.Paint

        ' Draw the background of the control box
        Me.DrawCenterPictureBox(e.Graphics)

    End Sub

    ''' <summary>
    ''' Stops first because ScrollFrames restarts the timer only when the tray has not snapped, so
    ''' the tick sequence ends on its own.
    ''' </summary>
    Private Sub _ScrollTimer_Tick(sender As Object, e As EventArgs) Handles _ScrollTimer.Tick

        Me.ScrollTimer.Stop()
        Me.ScrollFrames()

    End Sub

    ''' <summary>
    ''' Next and Previous react on MouseDown, so each press moves one page in the current chain.
    ''' </summary>
    Private Sub _NextButton_MouseDown(sender As Object, e As MouseEventArgs) Handles _NextButton.MouseDown

        Me.ScrollNext()

    End Sub

    Private Sub _PreviousButton_MouseDown(sender As Object, e As MouseEventArgs) Handles _PreviousButton.MouseDown

        Me.ScrollPrevious()

    End Sub

    ''' <summary>
    ''' IEC removes the numbering page from the visiting order.
    ''' </summary>
    Private Sub _IECButton_WasClickedOn() Handles _IECButton.WasClickedOn

        Me.ReactToIECSymbolChoice()

    End Sub

    Private Sub _IEEEButton_WasClickedOn() Handles _IEEEButton.WasClickedOn

        Me.ReactToIEEESymbolChoice()

    End Sub

    ''' <summary>
    ''' Australian/NZ keeps the numbering page, just as IEEE does.
    ''' </summary>
    Private Sub _AusButton_WasClickedOn() Handles _AusButton.WasClickedOn

        Me.ReactToIEEESymbolChoice()

    End Sub

    ''' <summary>
    ''' Any coordinate choice unlocks Next on the numbering page, which AncorCurrentFrameIfPossible
    ''' hid on arrival.
    ''' </summary>
    Private Sub _StandardCoordinatesButton_WasClickedOn() Handles _StandardCoordinatesButton.WasClickedOn

        Me.NextButton.Visible = True

    End Sub

    Private Sub _RungNumberingButton_WasClickedOn() Handles _RungNumberingButton.WasClickedOn

        Me.NextButton.Visible = True

    End Sub

    ''' <summary>
    ''' Re-places the header and icon, then repaints, since Draw's border and separators come from
    ''' DisplayRectangle and the header's Bottom.
    ''' </summary>
    Private Sub VeltaNoQuickSetupForm_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged

        Me.SetDimensionsAndPositions()
        Me.Invalidate()

    End Sub

End Class
