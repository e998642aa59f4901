' Runs a borderless, rounded quick-setup wizard whose pages are welcome, symbol standard, title
' block coordinates, company information and a final page, and stores the user's answers in a
' results object. The constructor builds a center panel that holds a wide tray, with every page
' panel placed side by side inside that tray. Next and Previous change the page index and
' direction, and a timer then moves the tray in steps until the current page snaps into view and
' the buttons are updated. Choosing IEC takes the numbering page out of the navigation chain, and
' choosing IEEE puts it back. On the last page, Next saves the choices, the text fields and the
' logo into SetupResult and closes the form. The close button is painted on the form and
' hit-tested from the form's own mouse events.
Imports GalveLix
Imports System.Drawing.Drawing2D
Imports ElviNo

Public Class VeltaNoQuickSetupForm

#Region "Constructors"
    Public Sub New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.Dpi
        ' Double buffering draws the form's own Paint output, the contour and the close button,
        ' off-screen first, which reduces flicker.
        Me.DoubleBuffered = True
        ' With no border there is no system caption, so closing is handled by the painted close
        ' button that the mouse handlers hit-test.
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.Icon = My.Resources.VeltaNoIcon
        ' The size is set before the Region and before initialiseCenterPictureBox, because both
        ' take their sizes from Width and Height.
        Me.Width = 900
        Me.Height = 576
        ' The window is clipped to a rounded path built from the full display rectangle with 30.
        ' Draw outlines a separate path that is inset by one pixel on the sides and built with 28.
        Me.Region = New Region(VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(Me.DisplayRectangle, 30))
        Me.BackgroundImageLayout = ImageLayout.Stretch
        Me.BackgroundImage = My.Resources.QuickSetupBackground
        ' The center panel must exist before the progress buttons, because both buttons receive
        ' CenterPictureBox as their host.
        initialiseCenterPictureBox()
        Me._NextButton = New VeltaNoQuickSetupProgressButton("NEXT", VeltaNoQuickSetupProgressButton.ButtonTypes.Right, Me.CenterPictureBox)
        Me._PreviousButton = New VeltaNoQuickSetupProgressButton("PREVIOUS", VeltaNoQuickSetupProgressButton.ButtonTypes.Left, Me.CenterPictureBox)
        ' Previous stays hidden on the first page. AncorCurrentFrameIfPossible shows it once the
        ' tray settles on a later page and hides it again on the return to page 0.
        Me.PreviousButton.Visible = False
        Me._FormCloseButton = New VeltaNoQuickSetupCloseButton(Me)
        ' Each tick moves the tray one step, so 30 ms between steps sets the animation pace; a
        ' step never exceeds 60 pixels.
        Me.ScrollTimer.Interval = 30
    End Sub

#End Region

#Region "Attributes"
    ''' <summary>
    ''' Filled only by SaveProcessResults; until then its fields keep the values
    ''' VeltaNoQuickSetupResults starts with.
    ''' </summary>
    Private _SetupResult As New VeltaNoQuickSetupResults
    Private WithEvents _CenterPictureBox As PictureBox
    ''' <summary>
    ''' Both paths are built on first use by their properties and then cached.
    ''' </summary>
    Private _FormContourPath, _CenterPictureBoxContourPath As GraphicsPath
    Private WithEvents _PreviousButton As VeltaNoQuickSetupProgressButton,
                       _NextButton As VeltaNoQuickSetupProgressButton
    Private _FormCloseButton As VeltaNoQuickSetupCloseButton
    ''' <summary>
    ''' FrameChain lists the pages in navigation order. FrameTray holds every page side by side and
    ''' slides inside CenterPictureBox to show one page at a time. While IEC is chosen, the tray
    ''' still contains the hidden numbering page even though the chain no longer does.
    ''' </summary>
    Private _FrameChain As New List(Of PictureBox), _FrameTray As PictureBox
    ''' <summary>
    ''' Each tick calls ScrollFrames. The tick handler stops the timer, and ScrollFrames restarts it
    ''' only while the page has not yet snapped.
    ''' </summary>
    Private WithEvents _ScrollTimer As New Timer
    ''' <summary>
    ''' ScrollDirection is -1 when moving to a later page (the tray moves left) and 1 when moving to
    ''' an earlier page; it sets the sign of each step. CurrentFrameIndex indexes FrameChain, not
    ''' the tray's physical order.
    ''' </summary>
    Private _ScrollOffSetStatus As Integer = 1,
            _ScrollDirection As Integer = 1,
            _CurrentFrameIndex As Integer
    ''' <summary>
    ''' Declared WithEvents so their WasClickedOn events reach the handlers at the end of the class.
    ''' Each pair of buttons is registered in each other's CounterButtons.
    ''' </summary>
    Private WithEvents _IEEEButton As VeltaNoQuickSetupSelectionButton,
                       _IECButton As VeltaNoQuickSetupSelectionButton,
                       _StandardCoordinatesButton As VeltaNoQuickSetupSelectionButton,
                       _RungNumberingButton As VeltaNoQuickSetupSelectionButton
    ''' <summary>
    ''' Created on the company information page and read back only in SaveProcessResults.
    ''' </summary>
    Private _LogoSelector As VeltaNoQuickSetupLogoSelector,
            _CompanyNameTextBox As VeltaNoQuickSetupTextBox,
            _StreetAddressTextBox As VeltaNoQuickSetupTextBox,
            _CityTextBox As VeltaNoQuickSetupTextBox,
            _EmailTextBox As VeltaNoQuickSetupTextBox,
            _PhoneNumberTextBox As VeltaNoQuickSetupTextBox
    Private _SetupSesults As VeltaNoQuickSetupResults = Nothing
    ''' <summary>
    ''' Kept so the symbol handlers can remove or reinsert the numbering page and move the two pages
    ''' that follow it.
    ''' </summary>
    Private _NumberingFrame As PictureBox,
            _CompanyInfoFrame As PictureBox,
            _FinalFrame As PictureBox
#End Region

#Region "Methods"

    ''' <summary>
    ''' Draws a grey 2-pixel outline along the cached form contour, then lets the close button draw
    ''' onto the same Graphics; called from the Paint handler.
    ''' </summary>
    Private Sub Draw(FormGraphics As Graphics)
        FormGraphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim FormMainPen As New Pen(Color.FromArgb(255, 120, 120, 120), 2)

        FormGraphics.DrawPath(FormMainPen, Me.FormContourPath)
        ' A new pen is created on every paint, so it is disposed straight after use.
        FormMainPen.Dispose()
        Me.FormCloseButton.Draw(FormGraphics)

    End Sub

    ''' <summary>
    ''' Builds the whole layout once: a center panel inset 100 pixels from each side, a tray inside
    ''' it, five pages laid side by side, and then the content of each page. For a 900x576 form the
    ''' panel is 700x367 at (100,109), the tray is 267 high, and the pages sit at Left 0, 700, 1400,
    ''' 2100 and 2800, so the tray ends up 3500 wide.
    ''' </summary>
    Private Sub initialiseCenterPictureBox()
        Dim FrameLoopIndex As Integer

        Me._CenterPictureBox = New PictureBox
        Me.Controls.Add(Me._CenterPictureBox)
        Me.CenterPictureBox.Width = Me.Width - 200
        Me.CenterPictureBox.Height = Me.Height - 209
        Me.CenterPictureBox.Top = 109
        Me.CenterPictureBox.Left = 100
        Me.CenterPictureBox.BackColor = Color.FromArgb(255, 248, 251, 224)
        Me.CenterPictureBox.BringToFront()
        Me._FrameTray = New PictureBox
        Me.CenterPictureBox.Controls.Add(Me.FrameTray)
        Me.FrameTray.BackColor = Color.Transparent
        Me.FrameTray.Top = 0
        Me.FrameTray.Left = 0
        Me.FrameTray.Width = Me.CenterPictureBox.Width
        ' The tray leaves the bottom 100 pixels of the panel uncovered.
        Me.FrameTray.Height = Me.CenterPictureBox.Height - 100
        Me.FrameTray.BorderStyle = BorderStyle.None
        ' Exactly five pages are created; the region blocks below fill them by index 0 to 4.
        For FrameLoopIndex = 0 To 4
            Dim NewFrame As New PictureBox
            Me.FrameChain.Add(NewFrame)
            Me.FrameTray.Controls.Add(NewFrame)
            NewFrame.BackColor = Color.Transparent
            NewFrame.Width = Me.CenterPictureBox.Width
            NewFrame.Top = 0

            ' Each later page starts at the previous page's right edge, and the tray widens to the
            ' new right edge, so the tray width always equals the sum of the page widths.
            If FrameLoopIndex = 0 Then
                NewFrame.Left = 0
            Else
                NewFrame.Left = Me.FrameChain.Item(FrameLoopIndex - 1).Right
                Me.FrameTray.Width = NewFrame.Right
            End If


            ' Each page takes the tray height that was already reduced by 100 above.
            NewFrame.Height = Me.FrameTray.Height

        Next

        ' Shared style for the page headlines. The font uses the first family of the session's
        ' private font collection, and TextVerticalPosition of 40 is the top of each headline.
        Dim TextColor As Color = Color.FromArgb(255, 78, 78, 78),
            TextFont As New Font(ElviNo.VeltaNoGlobalStuff.Session.PrivateFonts.Families(0), 18, FontStyle.Bold),
            TextVerticalPosition As Integer = 40,
            FrameInstance As PictureBox

#Region "Frame 00 - Welcome"

        'Frame 00 - Welcome
        FrameInstance = Me.FrameChain.Item(0)
        Dim FrameObjectWelcometo_lbl As New Label
        FrameInstance.Controls.Add(FrameObjectWelcometo_lbl)
        FrameObjectWelcometo_lbl.BackColor = Me.CenterPictureBox.BackColor
        FrameObjectWelcometo_lbl.BorderStyle = BorderStyle.None
        FrameObjectWelcometo_lbl.AutoSize = True
        FrameObjectWelcometo_lbl.Font = TextFont
        FrameObjectWelcometo_lbl.ForeColor = TextColor
        FrameObjectWelcometo_lbl.Text = "Thank you for installing VeltaNo Electrical!"
        FrameObjectWelcometo_lbl.Top = TextVerticalPosition
        FrameObjectWelcometo_lbl.UseCompatibleTextRendering = True
        ' The label is centered using the width of the full sentence, then moved 5 pixels left and
        ' shortened. This keeps its left edge where the whole sentence would start, and the logo
        ' image placed after the shorter label's right edge fills the rest of the line.
        CenterControl(FrameObjectWelcometo_lbl)
        With FrameObjectWelcometo_lbl
            .Left = .Left - 5
            .Text = "Thank you for installing"
        End With

        Dim FrameObjectRenvaRenLogo As New PictureBox
        FrameInstance.Controls.Add(FrameObjectRenvaRenLogo)
        FrameObjectRenvaRenLogo.BackgroundImageLayout = ImageLayout.Zoom
        FrameObjectRenvaRenLogo.Width = 175
        FrameObjectRenvaRenLogo.Height = 22
        FrameObjectRenvaRenLogo.BackgroundImage = My.Resources.VeltaNo_Electrical_logo
        ' The 22-pixel-high logo is set 5 pixels below the label top and 8 pixels to the right of
        ' the shortened label.
        FrameObjectRenvaRenLogo.Top = TextVerticalPosition + 5
        FrameObjectRenvaRenLogo.Left = FrameObjectWelcometo_lbl.Right + 8
        FrameObjectRenvaRenLogo.BringToFront()

        Dim FrameObjectJust_lbl As New Label
        FrameInstance.Controls.Add(FrameObjectJust_lbl)
        FrameObjectJust_lbl.BackColor = Me.CenterPictureBox.BackColor
        FrameObjectJust_lbl.BorderStyle = BorderStyle.None
        FrameObjectJust_lbl.AutoSize = True
        FrameObjectJust_lbl.Font = TextFont
        FrameObjectJust_lbl.ForeColor = TextColor
        FrameObjectJust_lbl.Text = "Just a few more steps and you're good to go!"
        FrameObjectJust_lbl.Top = 140
        FrameObjectJust_lbl.UseCompatibleTextRendering = True
        CenterControl(FrameObjectJust_lbl)

#End Region

#Region "Frame 01 - IEEE/IEC Symbol Choice"

        'Frame 01 - IEEE/IEC Symbol Choice
        FrameInstance = Me.FrameChain.Item(1)
        Dim FrameObjectChooseSymbols_lbl As New Label
        FrameInstance.Controls.Add(FrameObjectChooseSymbols_lbl)
        FrameObjectChooseSymbols_lbl.BackColor = Me.CenterPictureBox.BackColor
        FrameObjectChooseSymbols_lbl.BorderStyle = BorderStyle.None
        FrameObjectChooseSymbols_lbl.AutoSize = True
        FrameObjectChooseSymbols_lbl.Font = TextFont
        FrameObjectChooseSymbols_lbl.ForeColor = TextColor
        FrameObjectChooseSymbols_lbl.Text = "Specify the symbol standard you wish to use."
        FrameObjectChooseSymbols_lbl.Top = TextVerticalPosition
        FrameObjectChooseSymbols_lbl.UseCompatibleTextRendering = True
        CenterControl(FrameObjectChooseSymbols_lbl)


        ' Each selection button receives its parent page and a preview image. Lefts of 100 and 400
        ' place the pair side by side on the page.
        Me._IEEEButton = New VeltaNoQuickSetupSelectionButton(FrameInstance, My.Resources.IEEEExample)
        Me.IEEEButton.Left = 100
        Me.IEEEButton.Top = 80
        Me._IECButton = New VeltaNoQuickSetupSelectionButton(FrameInstance, My.Resources.IECExample)
        Me.IECButton.Left = 400
        Me.IECButton.Top = 80

        ' Each button is added to the other's CounterButtons, which links the IEEE and IEC pair.
        Me.IEEEButton.CounterButtons.Add(Me.IECButton)
        Me.IECButton.CounterButtons.Add(Me.IEEEButton)

        Dim FrameObjectIEEE_lbl As New Label
        FrameInstance.Controls.Add(FrameObjectIEEE_lbl)
        FrameObjectIEEE_lbl.BackColor = Me.CenterPictureBox.BackColor
        FrameObjectIEEE_lbl.BorderStyle = BorderStyle.None
        FrameObjectIEEE_lbl.AutoSize = True
        FrameObjectIEEE_lbl.Font = New Font(TextFont, FontStyle.Bold)
        FrameObjectIEEE_lbl.ForeColor = TextColor
        FrameObjectIEEE_lbl.Text = "IEEE"
        FrameObjectIEEE_lbl.Top = IEEEButton.Bottom + 5
        ' Centers the caption under its button: Left = button.Left + (button.Width - label.Width)
        ' / 2. For example, a 200-wide button at 100 with a 60-wide label gives 100 + 70 = 170;
        ' the label width comes from AutoSize after the Text was set.
        FrameObjectIEEE_lbl.Left = IEEEButton.Left + CInt((IEEEButton.Width - FrameObjectIEEE_lbl.Width) / 2)
        FrameObjectIEEE_lbl.UseCompatibleTextRendering = True


        Dim FrameObjectIEC_lbl As New Label
        FrameInstance.Controls.Add(FrameObjectIEC_lbl)
        FrameObjectIEC_lbl.BackColor = Me.CenterPictureBox.BackColor
        FrameObjectIEC_lbl.BorderStyle = BorderStyle.None
        FrameObjectIEC_lbl.AutoSize = True
        FrameObjectIEC_lbl.Font = New Font(TextFont, FontStyle.Bold)
        FrameObjectIEC_lbl.ForeColor = TextColor
        FrameObjectIEC_lbl.Text = "IEC"
        FrameObjectIEC_lbl.Top = IECButton.Bottom + 5
        FrameObjectIEC_lbl.Left = IECButton.Left + CInt((IECButton.Width - FrameObjectIEC_lbl.Width) / 2)
        FrameObjectIEC_lbl.UseCompatibleTextRendering = True

#End Region

#Region "Frame 02 - Numbering Option"

        'Frame 02 - Numbering Option
        FrameInstance = Me.FrameChain.Item(2)
        Dim FrameObjectNumberingChoice_lbl As New Label
        FrameInstance.Controls.Add(FrameObjectNumberingChoice_lbl)
        FrameObjectNumberingChoice_lbl.BackColor = Me.CenterPictureBox.BackColor
        FrameObjectNumberingChoice_lbl.BorderStyle = BorderStyle.None
        FrameObjectNumberingChoice_lbl.AutoSize = True
        FrameObjectNumberingChoice_lbl.Font = TextFont
        FrameObjectNumberingChoice_lbl.ForeColor = TextColor
        FrameObjectNumberingChoice_lbl.Text = "Indicate which title block coordinates you wish to use. "
        FrameObjectNumberingChoice_lbl.Top = TextVerticalPosition
        FrameObjectNumberingChoice_lbl.UseCompatibleTextRendering = True
        CenterControl(FrameObjectNumberingChoice_lbl)
        ' Saved before the two buttons are created, because their constructor calls read the
        ' NumberingFrame property.
        Me._NumberingFrame = FrameInstance


        ' Same side-by-side layout and cross-registration as the symbol pair, using title block
        ' preview images.
        Me._StandardCoordinatesButton = New VeltaNoQuickSetupSelectionButton(NumberingFrame, My.Resources.StandardTBCoordinates)
        Me.StandardCoordinatesButton.Left = 100
        Me.StandardCoordinatesButton.Top = 80
        Me._RungNumberingButton = New VeltaNoQuickSetupSelectionButton(NumberingFrame, My.Resources.RungNbTBCoordinates)
        Me.RungNumberingButton.Left = 400
        Me.RungNumberingButton.Top = 80
        Me.StandardCoordinatesButton.CounterButtons.Add(Me.RungNumberingButton)
        Me.RungNumberingButton.CounterButtons.Add(Me.StandardCoordinatesButton)

        Dim FrameObjectStandard_lbl As New Label
        FrameInstance.Controls.Add(FrameObjectStandard_lbl)
        FrameObjectStandard_lbl.BackColor = Me.CenterPictureBox.BackColor
        FrameObjectStandard_lbl.BorderStyle = BorderStyle.None
        FrameObjectStandard_lbl.AutoSize = True
        FrameObjectStandard_lbl.Font = New Font(TextFont, FontStyle.Bold)
        FrameObjectStandard_lbl.ForeColor = TextColor
        FrameObjectStandard_lbl.Text = "Standard"
        FrameObjectStandard_lbl.Top = StandardCoordinatesButton.Bottom + 5
        FrameObjectStandard_lbl.Left = StandardCoordinatesButton.Left + CInt((StandardCoordinatesButton.Width - FrameObjectStandard_lbl.Width) / 2)
        FrameObjectStandard_lbl.UseCompatibleTextRendering = True

        Dim FrameObjectRungNumbering_lbl As New Label
        FrameInstance.Controls.Add(FrameObjectRungNumbering_lbl)
        FrameObjectRungNumbering_lbl.BackColor = Me.CenterPictureBox.BackColor
        FrameObjectRungNumbering_lbl.BorderStyle = BorderStyle.None
        FrameObjectRungNumbering_lbl.AutoSize = True
        FrameObjectRungNumbering_lbl.Font = New Font(TextFont, FontStyle.Bold)
        FrameObjectRungNumbering_lbl.ForeColor = TextColor
        FrameObjectRungNumbering_lbl.Text = "Rung numbering"
        FrameObjectRungNumbering_lbl.Top = RungNumberingButton.Bottom + 5
        FrameObjectRungNumbering_lbl.Left = RungNumberingButton.Left + CInt((RungNumberingButton.Width - FrameObjectRungNumbering_lbl.Width) / 2)
        FrameObjectRungNumbering_lbl.UseCompatibleTextRendering = True

#End Region

#Region "Frame 03 - Company Info"

        'Frame 03 - Company Info
        FrameInstance = Me.FrameChain.Item(3)
        Dim FrameObjectEntercompanyinformation_lbl As New Label
        FrameInstance.Controls.Add(FrameObjectEntercompanyinformation_lbl)
        FrameObjectEntercompanyinformation_lbl.BackColor = Me.CenterPictureBox.BackColor
        FrameObjectEntercompanyinformation_lbl.BorderStyle = BorderStyle.None
        FrameObjectEntercompanyinformation_lbl.AutoSize = True
        FrameObjectEntercompanyinformation_lbl.Font = TextFont
        FrameObjectEntercompanyinformation_lbl.ForeColor = TextColor
        FrameObjectEntercompanyinformation_lbl.Text = "Enter your company information:"
        FrameObjectEntercompanyinformation_lbl.Top = TextVerticalPosition
        FrameObjectEntercompanyinformation_lbl.UseCompatibleTextRendering = True
        CenterControl(FrameObjectEntercompanyinformation_lbl)
        ' Saved so the symbol handlers can move this page when the numbering page is removed or
        ' restored.
        Me._CompanyInfoFrame = FrameInstance

        ' The company name box is created first with width 300. The later boxes copy its width and
        ' are stacked 5 pixels apart beneath it.
        Me._CompanyNameTextBox = New VeltaNoQuickSetupTextBox(FrameInstance, Me.CenterPictureBox.BackColor, "Company name", 300, 15)
        Me.CompanyNameTextBox.Left = 140
        Me.CompanyNameTextBox.Top = 130
        Me._StreetAddressTextBox = New VeltaNoQuickSetupTextBox(FrameInstance, Me.CenterPictureBox.BackColor, "Street address", CompanyNameTextBox.Width, 11)
        Me.StreetAddressTextBox.Left = Me.CompanyNameTextBox.Left
        Me.StreetAddressTextBox.Top = Me.CompanyNameTextBox.Bottom + 5
        Me._CityTextBox = New VeltaNoQuickSetupTextBox(FrameInstance, Me.CenterPictureBox.BackColor, "City", CompanyNameTextBox.Width, 11)
        Me.CityTextBox.Left = Me.CompanyNameTextBox.Left
        Me.CityTextBox.Top = Me.StreetAddressTextBox.Bottom + 5
        Me._EmailTextBox = New VeltaNoQuickSetupTextBox(FrameInstance, Me.CenterPictureBox.BackColor, "Email", CompanyNameTextBox.Width, 11)
        Me.EmailTextBox.Left = Me.CompanyNameTextBox.Left
        Me.EmailTextBox.Top = Me.CityTextBox.Bottom + 5
        Me._PhoneNumberTextBox = New VeltaNoQuickSetupTextBox(FrameInstance, Me.CenterPictureBox.BackColor, "Phone number", CompanyNameTextBox.Width, 11)
        Me.PhoneNumberTextBox.Left = Me.CompanyNameTextBox.Left
        Me.PhoneNumberTextBox.Top = Me.EmailTextBox.Bottom + 5

        ' The page background image is zoomed behind the fields.
        FrameInstance.BackgroundImageLayout = ImageLayout.Zoom
        FrameInstance.BackgroundImage = My.Resources.TitleBlockInfo
        ' The logo selector is aligned with the top of the first text box and placed 20 pixels to
        ' the right of the text column.
        Me._LogoSelector = New VeltaNoQuickSetupLogoSelector(FrameInstance)
        Me.LogoSelector.Top = Me.CompanyNameTextBox.Top
        Me.LogoSelector.Left = Me.CompanyNameTextBox.Right + 20

#End Region

#Region "Frame 04 - Final"
        'Frame 04 - Final
        FrameInstance = Me.FrameChain.Item(4)
        Dim FrameObjectAllDone_lbl As New Label
        FrameInstance.Controls.Add(FrameObjectAllDone_lbl)
        FrameObjectAllDone_lbl.BackColor = Me.CenterPictureBox.BackColor
        FrameObjectAllDone_lbl.BorderStyle = BorderStyle.None
        FrameObjectAllDone_lbl.AutoSize = True
        FrameObjectAllDone_lbl.Font = TextFont
        FrameObjectAllDone_lbl.ForeColor = TextColor
        FrameObjectAllDone_lbl.Text = "All done, you're good to go!"
        FrameObjectAllDone_lbl.Top = TextVerticalPosition
        FrameObjectAllDone_lbl.UseCompatibleTextRendering = True
        CenterControl(FrameObjectAllDone_lbl)

        ' Saved so the symbol handlers can place this page after the company information page.
        Me._FinalFrame = FrameInstance

        Dim FrameObjectCheckout_lbl As New Label
        FrameInstance.Controls.Add(FrameObjectCheckout_lbl)
        FrameObjectCheckout_lbl.BackColor = Me.CenterPictureBox.BackColor
        FrameObjectCheckout_lbl.BorderStyle = BorderStyle.None
        FrameObjectCheckout_lbl.AutoSize = True
        FrameObjectCheckout_lbl.Font = TextFont
        FrameObjectCheckout_lbl.ForeColor = TextColor
        FrameObjectCheckout_lbl.Text = "Don't forget to checkout the tutorials section!"
        FrameObjectCheckout_lbl.Top = 95
        FrameObjectCheckout_lbl.UseCompatibleTextRendering = True
        CenterControl(FrameObjectCheckout_lbl)

        Dim FrameObjectTutorialsPictureBar As New VeltaNoQuickSetupTutorialsPictureBar(FrameInstance)
        ' Only Left depends on centering, so setting Top afterwards does not disturb it.
        CenterControl(FrameObjectTutorialsPictureBar)
        FrameObjectTutorialsPictureBar.Top = FrameObjectCheckout_lbl.Bottom + 20

#End Region

    End Sub

    ''' <summary>
    ''' Centers the control horizontally in its parent, so the control must already be added to a
    ''' parent. The Double result of / is converted to Integer by rounding, with halves going to
    ''' even: parent 700 and control 301 give 199.5, so Left is 200.
    ''' </summary>
    Private Sub CenterControl(SourceControl As Control)
        SourceControl.Left = (SourceControl.Parent.Width - SourceControl.Width) / 2
    End Sub

    ''' <summary>
    ''' Chooses the signed pixel step for one tick. LeftScrollStep is the tray's offset past a
    ''' multiple of the panel width, and RightScrollStep is the same calculation shifted by one
    ''' width. The smaller value is used, capped at 60, then signed by ScrollDirection. When the
    ''' tray sits exactly on a boundary, both are 0 and a 5-pixel step starts the motion. For a 700
    ''' width moving forward from 0, the tray passes through -5, -10, -20, -40, -80 and then moves
    ''' 60 at a time.
    ''' </summary>
    Private Function GetNextScrollStep() As Integer
        Dim LeftScrollStep, RightScrollStep As Integer

        LeftScrollStep = Math.Abs(Me.FrameTray.Left Mod Me.CenterPictureBox.Width)
        RightScrollStep = Math.Abs((Me.FrameTray.Left + Me.CenterPictureBox.Width) Mod Me.CenterPictureBox.Width)

        If LeftScrollStep = 0 Then
            LeftScrollStep = 5
            RightScrollStep = 5
        End If

        If RightScrollStep >= LeftScrollStep Then
            GetNextScrollStep = LeftScrollStep
        Else
            GetNextScrollStep = RightScrollStep
        End If

        If GetNextScrollStep > 60 Then
            GetNextScrollStep = 60
        End If

        GetNextScrollStep = GetNextScrollStep * Me.ScrollDirection

    End Function

    ''' <summary>
    ''' Snaps the tray to the current page when it is close enough, by setting Left to minus that
    ''' page's Left, and then updates the buttons. Returns True on a snap, which ends the timer loop
    ''' in ScrollFrames.
    ''' </summary>
    Private Function AncorCurrentFrameIfPossible() As Boolean
        Const SCROLLING_LEFT As Integer = -1

        Select Case Me.ScrollDirection
            Case SCROLLING_LEFT
                Dim FrameHasBeenAncored As Boolean = False

                ' When moving forward, the tray snaps if it is within 40 pixels of the target or
                ' already past it. With a target Left of 700, a tray at -665 gives a difference of
                ' -35 and snaps to -700.
                If Math.Abs(Math.Abs(Me.FrameTray.Left) - Me.CurrentFrame.Left) <= 40 Then
                    FrameHasBeenAncored = True
                End If
                If Math.Abs(Me.FrameTray.Left) - Me.CurrentFrame.Left > 0 Then
                    FrameHasBeenAncored = True
                End If

                If FrameHasBeenAncored Then
                    Me.FrameTray.Left = -Me.CurrentFrame.Left
                    ' On index 1, Next stays hidden until one of the symbol buttons is clicked on.
                    If Me.CurrentFrameIndex > 0 Then Me.PreviousButton.Visible = True
                    If Me.CurrentFrameIndex = 1 Then
                        If Not Me.IEEEButton.ClickedOn And Not Me.IECButton.ClickedOn Then
                            Me.NextButton.Visible = False
                        End If
                    End If

                    ' Compared by reference because the numbering page's index changes when it is
                    ' removed from the chain.
                    If Me.FrameChain.Item(Me.CurrentFrameIndex) Is Me.NumberingFrame Then
                        If Not Me.StandardCoordinatesButton.ClickedOn And Not Me.RungNumberingButton.ClickedOn Then
                            Me.NextButton.Visible = False
                        End If
                    End If

                    ' On the last page Next switches to its final state, so the next press runs
                    ' SaveProcessResults through ScrollNext.
                    If Me.CurrentFrameIndex = Me.FrameChain.Count - 1 Then
                        Me.NextButton.FinalState = True
                        NextButton.Text = "START!!!"
                    End If

                    Return True
                End If

            Case Else
                ' When moving back, |tray.Left| minus the page Left shrinks toward the target, and
                ' the tray snaps once the difference is below 15. With a target of 700, a tray at
                ' -710 gives 10 and snaps to -700.
                If Math.Abs(Me.FrameTray.Left) - Me.CurrentFrame.Left < 15 Or Math.Abs(Me.FrameTray.Left) - Me.CurrentFrame.Left < 0 Then
                    Me.FrameTray.Left = -Me.CurrentFrame.Left
                    ' Going back always leaves the last page, so Next returns to its normal text
                    ' and state.
                    Me.NextButton.FinalState = False
                    Me.NextButton.Text = "NEXT"
                    If Me.CurrentFrameIndex = 1 Then
                        If Not Me.IEEEButton.ClickedOn And Not Me.IECButton.ClickedOn Then
                            Me.NextButton.Visible = False
                        Else
                            Me.NextButton.Visible = True
                        End If
                    End If
                    ' Back on the welcome page, Previous is hidden and Next is shown.
                    If Me.CurrentFrameIndex = 0 Then
                        Me.PreviousButton.Visible = False
                        Me.NextButton.Visible = True
                    End If

                    Return True
                End If
        End Select

        Return False

    End Function

    ''' <summary>
    ''' Performs one animation step: moves the tray, then tries to snap it. If there is no snap, the
    ''' timer is restarted so the next tick repeats the step. The first call comes from ScrollNext
    ''' or ScrollPrevious, and later calls come from the tick handler.
    ''' </summary>
    Private Sub ScrollFrames()
        Dim RightLeft As Double = Me.ScrollDirection / Math.Abs(Me.ScrollDirection)
        Me.FrameTray.Left += Me.GetNextScrollStep

        If Not Me.AncorCurrentFrameIfPossible() Then
            Me.ScrollTimer.Start()
        End If

    End Sub

    ''' <summary>
    ''' For IEC, the numbering page leaves the chain and is hidden. The company information page
    ''' moves into its slot and the final page follows it, so tray positions still match chain
    ''' order: 1400 and 2100 for a 700 width. The Contains guard makes repeated IEC clicks change
    ''' nothing further.
    ''' </summary>
    Private Sub ReactToIECSymbolChoice()
        Me.NextButton.Visible = True
        If Me.FrameChain.Contains(Me.NumberingFrame) Then
            Me.FrameChain.Remove(Me.NumberingFrame)
            Me.NumberingFrame.Visible = False
            Me.CompanyInfoFrame.Left = Me.NumberingFrame.Left
            Me.FinalFrame.Left = Me.CompanyInfoFrame.Right
        End If

    End Sub

    ''' <summary>
    ''' For IEEE, the numbering page is reinserted at chain index 2, straight after the symbol page,
    ''' and the later pages are pushed back. For a 700 width, company information returns to 2100
    ''' and the final page to 2800.
    ''' </summary>
    Private Sub ReactToIEEESymbolChoice()
        Me.NextButton.Visible = True
        If Not Me.FrameChain.Contains(Me.NumberingFrame) Then
            Me.FrameChain.Insert(2, NumberingFrame)
            Me.NumberingFrame.Visible = True
            Me.CompanyInfoFrame.Left = Me.NumberingFrame.Right
            Me.FinalFrame.Left = Me.CompanyInfoFrame.Right
        End If

    End Sub

    ''' <summary>
    ''' Shows a modal message box with two choices and paragraph markup in the text, reads Response,
    ''' and then disposes the box. The form closes only when Response equals the second choice text
    ''' exactly, so that text must match in both places.
    ''' </summary>
    Private Sub ProcessCloseButtonClicked()
        Dim MessageText As String = "<p>Closing this window will cancel the quick setup process, and VeltaNo Electrical will run using default settings.</p>" &
                                    "<p>Are you sure you wish to cancel the quick setup?",
            Choices As New List(Of String)

        Choices.Add("Continue setup")
        Choices.Add("Run VeltaNo using default settings")

        Dim NewMessageBox As New VeltaNoQuickSetupMessageBox(MessageText, Choices, MessageBoxIcon.Warning),
            MessageBoxResponse As String

        NewMessageBox.ShowDialog()
        MessageBoxResponse = NewMessageBox.Response
        NewMessageBox.Dispose()

        If MessageBoxResponse = "Run VeltaNo using default settings" Then
            Me.IECButton.ClickedOn = False
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' The index is raised before ScrollFrames so that CurrentFrame already points at the target
    ''' page. On the last page, Next saves and closes instead of scrolling.
    ''' </summary>
    Private Sub ScrollNext()
        If Me.CurrentFrameIndex < Me.FrameChain.Count - 1 Then
            Me.CurrentFrameIndex += 1
            Me.ScrollDirection = -1
            Me.ScrollFrames()
        Else
            Me.SaveProcessResults()
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing on page 0.
    ''' </summary>
    Private Sub ScrollPrevious()
        If Me.CurrentFrameIndex > 0 Then
            Me.CurrentFrameIndex -= 1
            Me.ScrollDirection = 1
            Me.ScrollFrames()
        End If
    End Sub

    ''' <summary>
    ''' Select Case True runs the first case that holds. The symbol standard is IEC only when its
    ''' button is clicked on, and IEEE otherwise, including when neither was chosen. The coordinates
    ''' are Standard unless the rung numbering button is clicked on; that button's state is read
    ''' even while IEC has removed its page.
    ''' </summary>
    Private Sub SaveProcessResults()
        Me.SetupResult.ProcessResult = VeltaNoQuickSetupResults.ProcessResults.SetupSucceeded

        Select Case True
            Case Me.IECButton.ClickedOn
                Me.SetupResult.SymbolStandard = VeltaNoQuickSetupResults.SymbolStandards.IEC
            Case Else
                Me.SetupResult.SymbolStandard = VeltaNoQuickSetupResults.SymbolStandards.IEEE
        End Select

        Select Case True
            Case Me.RungNumberingButton.ClickedOn
                Me.SetupResult.TitleBlockCoordinate = VeltaNoQuickSetupResults.TitleBlockCoordinates.RungNumbering
            Case Else
                Me.SetupResult.TitleBlockCoordinate = VeltaNoQuickSetupResults.TitleBlockCoordinates.Standard
        End Select

        Me.SetupResult.CompanyName = Me.CompanyNameTextBox.Text
        Me.SetupResult.StreetAddress = Me.StreetAddressTextBox.Text
        Me.SetupResult.City = Me.CityTextBox.Text
        Me.SetupResult.Email = Me.EmailTextBox.Text
        Me.SetupResult.PhoneNumber = Me.PhoneNumberTextBox.Text

        Me.LogoSelector.Width = 200
        Me.LogoSelector.Height = 200

        ' Without a chosen background image, a 200x200 bitmap is stored; otherwise a rescaled
        ' 300x300 copy of the chosen image is stored.
        Select Case True
            Case Me.LogoSelector.BackgroundImage Is Nothing
                Me.SetupResult.Logo = Me.GetTransparentLogo
            Case Else
                Me.SetupResult.Logo = Me.GetLogoFromLogoSelector
        End Select

    End Sub

    ''' <summary>
    ''' Returns a new 200x200 bitmap with MakeTransparent(Color.Black) applied to it.
    ''' </summary>
    Private Function GetTransparentLogo() As Image
        Dim NewBitmap As New Bitmap(200, 200)
        NewBitmap.MakeTransparent(Color.Black)
        Return NewBitmap
    End Function

    ''' <summary>
    ''' Fits the selector image into a 300x300 square while keeping its proportions, and centers it.
    ''' The ratio is 300 divided by the longer side: a 600x400 image gives 0.5, so it is drawn
    ''' 300x200 at (0,50). The caller ensures BackgroundImage is not Nothing.
    ''' </summary>
    Private Function GetLogoFromLogoSelector() As Image
        Dim NewBitmapDimensions As Integer = 300,
            SelectorImage As Image = Me.LogoSelector.BackgroundImage,
            NewBitmap As New Bitmap(NewBitmapDimensions, NewBitmapDimensions),
            RescaleRatio As Double

        Select Case True
            Case SelectorImage.Width >= SelectorImage.Height
                RescaleRatio = NewBitmapDimensions / SelectorImage.Width
            Case Else
                RescaleRatio = NewBitmapDimensions / SelectorImage.Height
        End Select

        Dim RescaledRectangle As New Rectangle

        RescaledRectangle.Width = CInt(SelectorImage.Width * RescaleRatio)
        RescaledRectangle.Height = CInt(SelectorImage.Height * RescaleRatio)
        RescaledRectangle.X = CInt((NewBitmapDimensions - RescaledRectangle.Width) / 2)
        RescaledRectangle.Y = CInt((NewBitmapDimensions - RescaledRectangle.Height) / 2)

        Using NewGraphic As Graphics = Graphics.FromImage(NewBitmap)
            NewGraphic.DrawImage(SelectorImage, RescaledRectangle)
        End Using

        Return NewBitmap

    End Function

#End Region

#Region "Properties"
    ''' <summary>
    ''' Read by whatever shows the form; it holds the answers only after the user finishes the last
    ''' page.
    ''' </summary>
    Public ReadOnly Property SetupResult As VeltaNoQuickSetupResults
        Get
            Return Me._SetupResult
        End Get
    End Property

    Private ReadOnly Property CenterPictureBox As PictureBox
        Get
            Return Me._CenterPictureBox
        End Get
    End Property

    ''' <summary>
    ''' Built once from a rectangle inset by one pixel on the left and right and shortened by one
    ''' pixel at the bottom; later size changes are not reflected.
    ''' </summary>
    Private ReadOnly Property FormContourPath As GraphicsPath
        Get
            If Me._FormContourPath Is Nothing Then
                Dim DrawingRectangle As New Rectangle

                DrawingRectangle.X = 1
                DrawingRectangle.Y = 0
                DrawingRectangle.Width = Me.DisplayRectangle.Width - 2
                DrawingRectangle.Height = Me.DisplayRectangle.Height - 1
                Me._FormContourPath = VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(DrawingRectangle, 28)
            End If
            Return Me._FormContourPath
        End Get
    End Property

    ''' <summary>
    ''' Cached the same way: a plain rectangle one pixel smaller than the panel in each dimension.
    ''' </summary>
    Private ReadOnly Property CenterPictureBoxContourPath As GraphicsPath
        Get
            If Me._CenterPictureBoxContourPath Is Nothing Then
                Dim DrawingRectangle As New Rectangle

                DrawingRectangle.X = 0
                DrawingRectangle.Y = 0
                DrawingRectangle.Width = Me.CenterPictureBox.DisplayRectangle.Width - 1
                DrawingRectangle.Height = Me.CenterPictureBox.DisplayRectangle.Height - 1
                Me._CenterPictureBoxContourPath = New GraphicsPath()
                Me._CenterPictureBoxContourPath.AddRectangle(DrawingRectangle)
            End If
            Return Me._CenterPictureBoxContourPath
        End Get
    End Property

    Private ReadOnly Property PreviousButton As VeltaNoQuickSetupProgressButton
        Get
            Return Me._PreviousButton
        End Get
    End Property

    Private ReadOnly Property NextButton As VeltaNoQuickSetupProgressButton
        Get
            Return Me._NextButton
        End Get
    End Property

    Private ReadOnly Property FormCloseButton As VeltaNoQuickSetupCloseButton
        Get
            Return Me._FormCloseButton
        End Get
    End Property

    Private ReadOnly Property FrameChain As List(Of PictureBox)
        Get
            Return Me._FrameChain
        End Get
    End Property

    Private ReadOnly Property FrameTray As PictureBox
        Get
            Return Me._FrameTray
        End Get
    End Property

    Private ReadOnly Property ScrollTimer As Timer
        Get
            Return Me._ScrollTimer
        End Get
    End Property

    Private Property ScrollOffSetStatus As Integer
        Get
            Return Me._ScrollOffSetStatus
        End Get
        Set(value As Integer)
            Me._ScrollOffSetStatus = value
        End Set
    End Property

    Private Property ScrollDirection As Integer
        Get
            Return Me._ScrollDirection
        End Get
        Set(value As Integer)
            Me._ScrollDirection = value
        End Set
    End Property

    Private Property CurrentFrameIndex As Integer
        Get
            Return Me._CurrentFrameIndex
        End Get
        Set(value As Integer)
            Me._CurrentFrameIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Follows chain order, so after IEC removes the numbering page, index 2 returns the company
    ''' information page.
    ''' </summary>
    Private ReadOnly Property CurrentFrame As PictureBox
        Get
            Return Me.FrameChain.Item(CurrentFrameIndex)
        End Get
    End Property

    Private ReadOnly Property IEEEButton As VeltaNoQuickSetupSelectionButton
        Get
            Return Me._IEEEButton
        End Get
    End Property

    Private ReadOnly Property IECButton As VeltaNoQuickSetupSelectionButton
        Get
            Return Me._IECButton
        End Get
    End Property

    Private ReadOnly Property StandardCoordinatesButton As VeltaNoQuickSetupSelectionButton
        Get
            Return Me._StandardCoordinatesButton
        End Get
    End Property

    Private ReadOnly Property RungNumberingButton As VeltaNoQuickSetupSelectionButton
        Get
            Return Me._RungNumberingButton
        End Get
    End Property

    Private ReadOnly Property LogoSelector As VeltaNoQuickSetupLogoSelector
        Get
            Return Me._LogoSelector
        End Get
    End Property

    Private ReadOnly Property CompanyNameTextBox As VeltaNoQuickSetupTextBox
        Get
            Return Me._CompanyNameTextBox
        End Get
    End Property

    Private ReadOnly Property StreetAddressTextBox As VeltaNoQuickSetupTextBox
        Get
            Return Me._StreetAddressTextBox
        End Get
    End Property

    Private ReadOnly Property CityTextBox As VeltaNoQuickSetupTextBox
        Get
            Return Me._CityTextBox
        End Get
    End Property

    Private ReadOnly Property EmailTextBox As VeltaNoQuickSetupTextBox
        Get
            Return Me._EmailTextBox
        End Get
    End Property

    Private ReadOnly Property PhoneNumberTextBox As VeltaNoQuickSetupTextBox
        Get
            Return Me._PhoneNumberTextBox
        End Get
    End Property

    Public ReadOnly Property SetupSesults As VeltaNoQuickSetupResults
        Get
            Return Me._SetupSesults
        End Get
    End Property

    Private ReadOnly Property NumberingFrame As PictureBox
        Get
            Return Me._NumberingFrame
        End Get
    End Property

    Private ReadOnly Property CompanyInfoFrame As PictureBox
        Get
            Return Me._CompanyInfoFrame
        End Get
    End Property

    Private ReadOnly Property FinalFrame As PictureBox
        Get
            Return Me._FinalFrame
        End Get
    End Property

#End Region

#Region "Form Events"

    ''' <summary>
    ''' The close button is not a control, so presses are hit-tested against its circle path in form
    ''' coordinates.
    ''' </summary>
    Private Sub QuickSetupForm_MouseDown(sender As Object, e As MouseEventArgs) Handles MyBase.MouseDown
        If Me.FormCloseButton.BackGroundCirclePath.IsVisible(e.Location) Then
            Me.ProcessCloseButtonClicked()
        End If
    End Sub

    ''' <summary>
    ''' Updates the hover state using the same hit test on every mouse move.
    ''' </summary>
    Private Sub QuickSetupForm_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove
        If Me.FormCloseButton.BackGroundCirclePath.IsVisible(e.Location) Then
            Me.FormCloseButton.MouseOver = True
        Else
            Me.FormCloseButton.MouseOver = False
        End If
    End Sub

    Private Sub QuickSetupForm_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint
        Me.Draw(e.Graphics)
    End Sub

    ''' <summary>
    ''' Stopping first prevents another tick while ScrollFrames runs; ScrollFrames restarts the
    ''' timer if the page has not snapped.
    ''' </summary>
    Private Sub _ScrollTimer_Tick(sender As Object, e As EventArgs) Handles _ScrollTimer.Tick
        Me.ScrollTimer.Stop()
        Me.ScrollFrames()
    End Sub

    ''' <summary>
    ''' Navigation runs on press rather than release. A press during an animation moves the index
    ''' again, and the tray then heads for the new page.
    ''' </summary>
    Private Sub _NextButton_MouseDown(sender As Object, e As MouseEventArgs) Handles _NextButton.MouseDown
        Me.ScrollNext()
    End Sub

    Private Sub _PreviousButton_MouseDown(sender As Object, e As MouseEventArgs) Handles _PreviousButton.MouseDown
        Me.ScrollPrevious()
    End Sub

    Private Sub _IECButton_WasClickedOn() Handles _IECButton.WasClickedOn
        Me.ReactToIECSymbolChoice()
    End Sub

    Private Sub _IEEEButton_WasClickedOn() Handles _IEEEButton.WasClickedOn
        Me.ReactToIEEESymbolChoice()
    End Sub

    ''' <summary>
    ''' Either coordinate choice reveals Next on the numbering page.
    ''' </summary>
    Private Sub _StandardCoordinatesButton_WasClickedOn() Handles _StandardCoordinatesButton.WasClickedOn
        Me.NextButton.Visible = True
    End Sub

    Private Sub _RungNumberingButton_WasClickedOn() Handles _RungNumberingButton.WasClickedOn
        Me.NextButton.Visible = True
    End Sub

#End Region


End Class
