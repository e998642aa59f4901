' Shows one tutorial tip in a fixed-size, always-on-top window. SetToolTip looks up the tip's
' title, text, thumbnail and video link through GetTooltipInfo, creates the opt-out checkbox and
' the button tray, registers the tip with the session's tool-tips manager, and then lays out the
' controls. Layout runs again on every size change, and the form's Paint handler draws a rounded
' frame, two divider lines and the button tray. The tray's buttons are drawn rather than being
' controls, so hover is tracked on MouseMove and clicks are dispatched on MouseDown by prompt
' text. SetToolTip must run before the form is shown, because the paint and mouse handlers use the
' tray it creates.
Imports System.Drawing.Drawing2D
Imports ElviNo
Imports ElviNo.VeltaNoGlobalStuff
Imports ElviNo.VeltaNoInterfaces

''' <summary>
''' The members that carry an Implements clause for IVeltaNoToolTipForm are SetToolTip, ShowForm,
''' FormVisible and FormDisposed.
''' </summary>
Public Class VeltaNoToolTipViewer
    Implements IVeltaNoToolTipForm
    'URL command for youtube which should hide related videos at the end.
    Const cstStartURL As String = "https://www.youtube.com/embed/"
    ''' <summary>
    ''' Suffix that goes after a video identifier. The full links in GetTooltipInfo carry the same
    ''' rel=0 setting and also add autoplay=1.
    ''' </summary>
    Const cstEndURL As String = "?rel=0"
    ''' <summary>
    ''' Shared by every instance, so it reflects whichever viewer was last shown or closed. The
    ''' Shown handler sets it and the FormClosed handler clears it.
    ''' </summary>
    Private Shared _ToolTipWindowShown As Boolean = False
    ''' <summary>
    ''' Gap in pixels between the client edge and the painted rounded frame. Layout and painting
    ''' both read it through MarginOffSet.
    ''' </summary>
    Private _MarginOffSet As Integer = 10
    ''' <summary>
    ''' Inset in pixels of the content and divider lines inside the frame. It is added on top of the
    ''' outer margin.
    ''' </summary>
    Private _InsideMarginOffSet As Integer = 15
    Private _ButtonsTray As VeltaNoButtonsTray
    Private _CheckBox As VeltaNoCheckBoxControl
    ''' <summary>
    ''' Stays True until SetToolTip has created the checkbox and filled the labels. While it is
    ''' True, SetDimensionsAndPositions returns at once, so the size changes made in the constructor
    ''' do not position controls that do not exist yet.
    ''' </summary>
    Private _Initialising As Boolean = True
    ''' <summary>
    ''' Remembered so that closing can chain the follow-up tip and the play click can pick the
    ''' matching usage statistic.
    ''' </summary>
    Private _CurrentToolTipID As VeltaNoTooTipsManager.ToolTipsIDs
    ''' <summary>
    ''' Set by the Disposed handler so that callers can ask through FormDisposed whether this
    ''' instance can still be used.
    ''' </summary>
    Private _Disposed As Boolean = False
    ''' <summary>
    ''' Toggled by the play icon's MouseEnter and MouseLeave handlers, and read by its Paint handler
    ''' to draw the hover shade.
    ''' </summary>
    Private _MouseOverPlayIcon As Boolean = False
    Private _Title As String = ""
    Private _VideoThumbnail As Image = Nothing
    Private _BodyText As String = ""
    ''' <summary>
    ''' Filled by SetToolTip from GetTooltipInfo and opened by the play icon click. It stays empty
    ''' if the tip has no entry.
    ''' </summary>
    Private _VideoURL As String = ""

    Public Sub New()
        InitializeComponent()
        ' Double buffering keeps the frame and the tray from flickering when Invalidate repaints
        ' on resize.
        Me.DoubleBuffered = True
        Icon = My.Resources.VeltaNoLogoIconFilled
        FormBorderStyle = FormBorderStyle.FixedSingle
        ' Setting Width and Height raises SizeChanged. The _Initialising guard makes that first
        ' layout pass a no-op.
        Me.Width = 900
        Me.Height = 576
        BackColor = Color.FromArgb(255, 248, 251, 224)
        StartPosition = FormStartPosition.CenterScreen
        TopMost = True
        ' KeyPreview routes keystrokes to the form's KeyDown handler first, so Escape works even
        ' when a child control has focus.
        KeyPreview = True
        Text = "VeltaNo Electrical tool tips"
    End Sub

#Region " IVeltaNoToolTipViewer "
#Region " Public functions "
#Region " Public properties "
    Public ReadOnly Property FormVisible As Boolean Implements IVeltaNoToolTipForm.FormVisible
        Get
            ' Reports the live Visible flag, so it reads False after Escape hides the window as
            ' well as after it closes.
            FormVisible = Visible
        End Get
    End Property
    Public ReadOnly Property FormDisposed As Boolean Implements IVeltaNoToolTipForm.FormDisposed
        Get
            ' Becomes True only through the Disposed event handler.
            FormDisposed = _Disposed
        End Get
    End Property
#End Region 'Public properties
#End Region 'Public functions
#End Region 'IVeltaNoToolTipViewer


#Region " Private functions "
    ''' <summary>
    ''' Positions every control from the form's current size and from the header's size after its
    ''' font is set. Each block depends on the ones before it: the idea icon copies the header
    ''' height, the body and thumbnail start below the header, the play icon centers inside the
    ''' sized thumbnail, and the checkbox sits under the thumbnail. With the initial 900-pixel
    ''' width, the header is placed at Left 10+15-7 = 18 and is 700 wide, and the thumbnail is
    ''' placed at Left 225+100 = 325 and is 900-325-10-30 = 535 wide.
    ''' </summary>
    Private Sub SetDimensionsAndPositions()
        ' The layout needs CheckBox, which SetToolTip creates. Without this guard, the resizes
        ' done in the constructor would dereference Nothing.
        If _Initialising Then Exit Sub
        ' Special care is to be taken, as rescaling fonts can change the sizes of the header icons and client area
        ' font, which in turn changes the positions. So, order of calculations is important here.
        ' Header
        HeaderLabel.ForeColor = Color.FromArgb(255, 183, 0, 0)
        HeaderLabel.TextAlign = ContentAlignment.TopLeft
        HeaderLabel.Top = 40
        HeaderLabel.Left = MarginOffSet + InsideMarginOffSet - 7
        HeaderLabel.Width = Me.Width - 200
        HeaderLabel.Font = New Font("Calibri", VeltaNoCommonControlTools.GetRescaledFontSize(24), FontStyle.Bold)
        ' Reads the header height only after the new font has been assigned above, so the icon
        ' matches the rescaled header.
        IdeaIconPicturebox.Height = HeaderLabel.Height
        IdeaIconPicturebox.Width = IdeaIconPicturebox.Height
        IdeaIconPicturebox.Top = HeaderLabel.Top - 5
        IdeaIconPicturebox.BackgroundImageLayout = ImageLayout.Stretch
        IdeaIconPicturebox.BackgroundImage = My.Resources.IdeaIcon
        ' Right-aligns the icon inside the frame, mirroring the header's 7-pixel adjustment from
        ' the left side.
        IdeaIconPicturebox.Left = Me.DisplayRectangle.Width - MarginOffSet - InsideMarginOffSet - IdeaIconPicturebox.Width - 7
        ' Body label
        BodyLabel.Left = HeaderLabel.Left + 3
        ' Both the body and the thumbnail start 35 pixels below the header's bottom edge, so they
        ' share a top line.
        BodyLabel.Top = HeaderLabel.Bottom + MarginOffSet + 25
        BodyLabel.ForeColor = Color.FromArgb(255, 78, 78, 78)
        BodyLabel.Font = New Font("Calibri", VeltaNoCommonControlTools.GetRescaledFontSize(14), FontStyle.Regular)
        BodyLabel.UseCompatibleTextRendering = False
        ' Thumbnail
        ThumbnailPictureBox.Left = CInt(Me.Width / 4) + 100
        ThumbnailPictureBox.Width = Me.Width - ThumbnailPictureBox.Left - MarginOffSet - 2 * InsideMarginOffSet
        ThumbnailPictureBox.Top = HeaderLabel.Bottom + MarginOffSet + 25
        ' The 60 pixels reserved under the thumbnail leave room for the checkbox, which is placed
        ' 40 pixels below the thumbnail's bottom.
        ThumbnailPictureBox.Height = Me.DisplayRectangle.Height - ThumbnailPictureBox.Top - MarginOffSet - InsideMarginOffSet - 60
        ThumbnailPictureBox.BackgroundImageLayout = ImageLayout.Stretch
        ' Making the play icon a child of the thumbnail lets its transparent background show the
        ' thumbnail image beneath it. It also makes CenterControl measure against the thumbnail
        ' instead of the form.
        ThumbnailPictureBox.Controls.Add(PlayIconPictureBox)
        ' Play icon
        PlayIconPictureBox.BackColor = Color.Transparent
        PlayIconPictureBox.Width = 100
        PlayIconPictureBox.Height = PlayIconPictureBox.Width
        PlayIconPictureBox.BackgroundImageLayout = ImageLayout.Stretch
        PlayIconPictureBox.BackgroundImage = My.Resources.PlayIcon
        ' This must follow the thumbnail sizing above, since centering reads the parent's current
        ' size.
        CenterControl(PlayIconPictureBox, True)
        ' Checkbox
        CheckBox.Left = BodyLabel.Left + 3
        CheckBox.Top = ThumbnailPictureBox.Bottom + 40
    End Sub
    ''' <summary>
    ''' Centers the control within its parent and uses CInt, which rounds halves to even. A
    ''' 100-pixel icon in a 535-pixel-wide thumbnail gets Left CInt(435/2) = CInt(217.5) = 218. The
    ''' control must already have a parent.
    ''' </summary>
    Private Sub CenterControl(SourceControl As Control, Optional WithVertical As Boolean = False)
        SourceControl.Left = CInt((SourceControl.Parent.Width - SourceControl.Width) / 2)
        If WithVertical Then SourceControl.Top = CInt((SourceControl.Parent.Height - SourceControl.Height) / 2)
    End Sub
    ''' <summary>
    ''' Dispatches on the button's prompt text. The strings must match the captions passed to the
    ''' tray in SetToolTip exactly, and any other prompt does nothing.
    ''' </summary>
    Private Sub ProcessButtonClick(ClickedButton As VeltaNoButton)
        Select Case ClickedButton.Prompt
            Case "Close"
                ProcessCloseButtonClick()
            Case "Show all tutorials"
                ShowAllTutorials()
        End Select
    End Sub
    ''' <summary>
    ''' Closes the window, stores the opt-out choice if the checkbox is ticked, and then asks the
    ''' manager for the next tip in the sequence. The manager decides whether that tip is actually
    ''' displayed.
    ''' </summary>
    Private Sub ProcessCloseButtonClick()
        Close()
        If CheckBox.Value = VeltaNoCheckBoxControl.Values.Checked Then
            Session.ShowToolTips = False
        End If
        ' Start other ToolTips if required.
        Select Case _CurrentToolTipID
            ' After the introduction, the project-management tip is offered with no work object.
            Case VeltaNoTooTipsManager.ToolTipsIDs.Introduction
                Session.ToolTipsManager.DisplayToolTipIfRequired(VeltaNoTooTipsManager.ToolTipsIDs.ProjectManagement, Nothing)
            Case VeltaNoTooTipsManager.ToolTipsIDs.ProjectManagement
                Dim RelativeWorkObject As VeltaNoWorkObject = Nothing
                ' Offers the project-selection tip once for each opened work object whose class
                ' derives from "Project" (the True argument is passed through to IsSubClassOf).
                ' With several projects open, the manager is asked several times.
                For Each WorkObject As VeltaNoWorkObject In Session.OpenedWorkObjects(Nothing).List
                    If WorkObject.Class.IsSubClassOf("Project", True) Then
                        Session.ToolTipsManager.DisplayToolTipIfRequired(VeltaNoTooTipsManager.ToolTipsIDs.ProjectSelection, WorkObject)
                    End If
                Next
                Exit Select
            Case Else
        End Select
    End Sub
    Private Sub ShowAllTutorials()
        ' Clearing TopMost lets the browser window come in front of this one.
        TopMost = False
        Try
            System.Diagnostics.Process.Start("https://www.tutorials.example/tutorials.php")
        Catch ex As Exception
            Session.ShowMessage("There was an issue starting your default browser." & vbNewLine &
                                vbNewLine &
                                "Error detail: " & ex.Message,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the ByRef outputs for a known tip ID and returns True. VB Select Case does not fall
    ''' through, so the empty CreatingSymbols and Introduction cases, and any unlisted ID, return
    ''' False and leave the outputs untouched. The body texts contain their own line breaks, because
    ''' BodyLabel shows them as they are.
    ''' </summary>
    Private Function GetTooltipInfo(ToolTipID As VeltaNoTooTipsManager.ToolTipsIDs, Optional ByRef ThumbnailImage As Image = Nothing, Optional ByRef TutorialTitle As String = "", Optional ByRef ToolTipText As String = "", Optional ByRef VideoURL As String = "") As Boolean
        Select Case ToolTipID
            Case VeltaNoTooTipsManager.ToolTipsIDs.ProjectManagement
                ThumbnailImage = My.Resources.CreateProjectThumbnail
                TutorialTitle = "Creating a project"
                ToolTipText = "This short tutorial will" & vbCrLf &
                              "show you how to create" & vbCrLf &
                              "a project and add sheets." & vbCrLf &
                              vbCrLf &
                              "Adding connections and" & vbCrLf &
                              "symbols will be your next" & vbCrLf &
                              "step."
                VideoURL = "https://www.youtube.com/embed/eoDC5fYf-VY?autoplay=1&rel=0"
                Return True
            Case VeltaNoTooTipsManager.ToolTipsIDs.AssigningPartNumbers
                ThumbnailImage = My.Resources.AssigningPartNumbersThumbnail
                TutorialTitle = "Assiging part numbers"
                ToolTipText = "This short tutorial will" & vbCrLf &
                              "show you how to assign" & vbCrLf &
                              "part numbers, as well as" & vbCrLf &
                              "saving parts to the " & vbCrLf &
                              "Catalogue for future use."
                VideoURL = "https://www.youtube.com/embed/Bmi4SEXoyhw?autoplay=1&rel=0"
                Return True
            Case VeltaNoTooTipsManager.ToolTipsIDs.AutomaticNumbering
                ThumbnailImage = My.Resources.Numbering
                TutorialTitle = "Automatic numbering"
                ToolTipText = "This tutorial explains how" & vbCrLf &
                              "automatic numbering works" & vbCrLf &
                              "for different items, such as" & vbCrLf &
                              "projects, sheets, components" & vbCrLf &
                              "and wire."
                VideoURL = "https://www.youtube.com/embed/y-JUEUFSAjQ?autoplay=1&rel=0"
                Return True
            Case VeltaNoTooTipsManager.ToolTipsIDs.InsertingAndLinkingOPRs
                ThumbnailImage = My.Resources.InsertAndLinkOPRs
                TutorialTitle = "Inserting and linking off-page references"
                ToolTipText = "It looks like you have already" & vbCrLf &
                              "inserted a few connections, and" & vbCrLf &
                              "you may want to link them together." & vbCrLf &
                              vbCrLf &
                              "This tutorial covers off-page" & vbCrLf &
                              "references insertion, which" & vbCrLf &
                              "manages wires that continue onto" & vbCrLf &
                              "more than one sheet."
                VideoURL = "https://www.youtube.com/embed/qUU2hztF6Iw?autoplay=1&rel=0"
                Return True
            Case VeltaNoTooTipsManager.ToolTipsIDs.InsertingConnections
                ThumbnailImage = My.Resources.InsertingConnectionThumbnail
                TutorialTitle = "Inserting connections"
                ToolTipText = "This tutorial covers single-phase" & vbCrLf &
                              "and multi-phase connection" & vbCrLf &
                              "insertion." & vbCrLf &
                              vbCrLf &
                              "It prepares the schematic for the" & vbCrLf &
                              "insertion of symbols."
                VideoURL = "https://www.youtube.com/embed/G2OBxtdfUuY?autoplay=1&rel=0"
                Return True
            Case VeltaNoTooTipsManager.ToolTipsIDs.LinkSymbolsTogether
                ThumbnailImage = My.Resources.LinkSymbolsThumbnail
                TutorialTitle = "Linking symbols together"
                ToolTipText = "This tutorial covers how to" & vbCrLf &
                              "link symbols together, such as" & vbCrLf &
                              "contacts are linked with a coil."
                VideoURL = "https://www.youtube.com/embed/Yf57g1fCoYo?autoplay=1&rel=0"
                Return True
            Case VeltaNoTooTipsManager.ToolTipsIDs.InsertingSymbols
                ThumbnailImage = My.Resources.InsertingSymbolsThumbnail
                TutorialTitle = "Inserting symbols"
                ToolTipText = "It looks like you have already" & vbCrLf &
                              "inserted a few symbols." & vbCrLf &
                              vbCrLf &
                              "This tutorial should give you" & vbCrLf &
                              "a few tricks you should find" & vbCrLf &
                              "helpful."
                VideoURL = "https://www.youtube.com/embed/dX2iwbVRCRE?autoplay=1&rel=0"
                Return True
            Case VeltaNoTooTipsManager.ToolTipsIDs.ManagingTerminalStrips
                ThumbnailImage = My.Resources.TerminalStripsThumbnail
                TutorialTitle = "Managing terminal strips"
                ToolTipText = "In this tutorial, you will learn" & vbCrLf &
                              "about terminals, how to organise" & vbCrLf &
                              "them within terminal strips, and" & vbCrLf &
                              "how to automatically generate" & vbCrLf &
                              "terminal strip layouts."
                VideoURL = "https://www.youtube.com/embed/-_r6vhNnaZA?autoplay=1&rel=0"
                Return True
            Case VeltaNoTooTipsManager.ToolTipsIDs.CreatingSymbols
            Case VeltaNoTooTipsManager.ToolTipsIDs.InsertingMulticoreCables
                ThumbnailImage = My.Resources.MulticoreCableThumbnail
                TutorialTitle = "Inserting multicore cables"
                ToolTipText = "This tutorial covers how to use" & vbCrLf &
                              "cable connections in conjunction" & vbCrLf &
                              "with multicore junctions symbols" & vbCrLf &
                              "to insert multicore cables in your" & vbCrLf &
                              "schematics."
                VideoURL = "https://www.youtube.com/embed/tdT2q7GYjUM?autoplay=1&rel=0"
                Return True
            Case VeltaNoTooTipsManager.ToolTipsIDs.Introduction
            Case VeltaNoTooTipsManager.ToolTipsIDs.UsingPLCs
                ThumbnailImage = My.Resources.UsingPLCThumbnail
                TutorialTitle = "Using PLCs"
                ToolTipText = "This tutorial covers how to work" & vbCrLf &
                              "with PLCs, I/O lists, and the" & vbCrLf &
                              "available PLC tools."
                VideoURL = "https://www.youtube.com/embed/4x2P_Y4syig?autoplay=1&rel=0"
                Return True
            Case VeltaNoTooTipsManager.ToolTipsIDs.BlockGenerator
                ThumbnailImage = My.Resources.BlockGeneratorThumbnail
                TutorialTitle = "Block Generator"
                ToolTipText = "This tutorial covers how to use" & vbCrLf &
                              "the Block Generator in order to" & vbCrLf &
                              "let VeltaNo automatically generate" & vbCrLf &
                              "symbols and blocks based on part" & vbCrLf &
                              "specifications." & vbCrLf &
                              vbCrLf &
                              "This is especially useful for" & vbCrLf &
                              "PLCs, PLC modules and drives."
                VideoURL = "https://www.youtube.com/embed/r_LJ8wTdI5s?autoplay=1&rel=0"
                Return True
            Case VeltaNoTooTipsManager.ToolTipsIDs.BlockGeneratorCustomBlocks
                ThumbnailImage = My.Resources.CatalogueToolsThumbnail
                TutorialTitle = "Block Generator"
                ToolTipText = "Looking for a specific PLC or" & vbCrLf &
                              "Drive block you can't find?" & vbCrLf &
                              vbCrLf &
                              "See how you can quickly and" & vbCrLf &
                              "easily make your own large" & vbCrLf &
                              "blocks using the Block Generator!"
                ' Uses the same video link as BlockGenerator, with a different title text and
                ' thumbnail.
                VideoURL = "https://www.youtube.com/embed/r_LJ8wTdI5s?autoplay=1&rel=0"
                Return True
            Case VeltaNoTooTipsManager.ToolTipsIDs.CatalogueTools
                ThumbnailImage = My.Resources.CatalogueToolsThumbnail
                TutorialTitle = "Catalogue tools"
                ToolTipText = "This tutorial explains how to" & vbCrLf &
                              "modify existing component" & vbCrLf &
                              "categories, such as motor," & vbCrLf &
                              "breaker and overload, as well as" & vbCrLf &
                              "to create new ones."
                VideoURL = "https://www.youtube.com/embed/wqYp7a_gVik?autoplay=1&rel=0"
                Return True
        End Select
        Return False
    End Function

#End Region 'Private functions
#Region " Protected functions "
#Region " Public properties "
    ''' <summary>
    ''' Loads the tip's content into the labels and thumbnail, adds the opt-out checkbox and the
    ''' two-button tray, and only then clears _Initialising and runs the first layout. The return
    ''' value of GetTooltipInfo is ignored, so an ID with no entry yields an empty header and body.
    ''' The tip is registered as displayed here, before the form is shown.
    ''' </summary>
    Public Sub SetToolTip(ToolTipID As VeltaNoTooTipsManager.ToolTipsIDs) Implements IVeltaNoToolTipForm.SetToolTip
        _CurrentToolTipID = ToolTipID
        GetTooltipInfo(ToolTipID, _VideoThumbnail, _Title, _BodyText, _VideoURL)
        ThumbnailPictureBox.BackgroundImage = VideoThumbnail
        HeaderLabel.Text = Title
        BodyLabel.Text = BodyText
        ' A new checkbox is created on every call, so the method is meant to be called once per
        ' viewer.
        _CheckBox = New VeltaNoCheckBoxControl("Don't show tool tips anymore.")
        Controls.Add(CheckBox)

        ' Add buttons.
        Dim NewList As New List(Of String)
        NewList.Add("Show all tutorials")
        NewList.Add("Close")
        ' The tray's button order follows the list. The meaning of the Boolean flags belongs to
        ' the tray's own code.
        _ButtonsTray = New VeltaNoButtonsTray(Me, NewList, False, True)
        ' Cleared only now, so the layout below is the first one that runs with every control
        ' present.
        _Initialising = False
        Session.ToolTipsManager.AddToListOfDisplayedTooTips(_CurrentToolTipID)
        SetDimensionsAndPositions()
    End Sub
    Public Sub ShowForm() Implements IVeltaNoToolTipForm.ShowForm
        ' Shown modelessly, so the caller continues immediately. The Shown event then sets the
        ' shared ToolTipWindowShown flag.
        Me.Show()

    End Sub
#End Region
#End Region 'Protected functions
#Region " Private properties "
    Private ReadOnly Property MarginOffSet As Integer
        Get
            MarginOffSet = _MarginOffSet
        End Get
    End Property
    Private ReadOnly Property InsideMarginOffSet As Integer
        Get
            InsideMarginOffSet = _InsideMarginOffSet
        End Get
    End Property
    Private Property ButtonsTray As VeltaNoButtonsTray
        Get
            Return _ButtonsTray
        End Get
        Set(value As VeltaNoButtonsTray)
            _ButtonsTray = value
        End Set
    End Property
    Private ReadOnly Property CheckBox As VeltaNoCheckBoxControl
        Get
            CheckBox = _CheckBox
        End Get
    End Property
    Private Property Initialising As Boolean
        Get
            Initialising = _Initialising
        End Get
        Set(value As Boolean)
            _Initialising = value
        End Set
    End Property
    Private ReadOnly Property CurrentToolTipID As VeltaNoTooTipsManager.ToolTipsIDs
        Get
            CurrentToolTipID = _CurrentToolTipID
        End Get
    End Property
#End Region 'Private properties
#Region " Protected properties "
    ''' <summary>
    ''' Shared read-only view of the flag that Shown sets and FormClosed clears. Escape only hides
    ''' the window, so the flag stays True in that case.
    ''' </summary>
    Public Shared ReadOnly Property ToolTipWindowShown As Boolean
        Get
            ToolTipWindowShown = _ToolTipWindowShown
        End Get
    End Property
#End Region 'Protected properties
#Region " Public properties "
    ''' <summary>
    ''' Public, but in the code shown it is written only by the play icon's mouse handlers.
    ''' </summary>
    Public Property MouseOverPlayIcon() As Boolean
        Get
            Return _MouseOverPlayIcon
        End Get
        Set(value As Boolean)
            _MouseOverPlayIcon = value
        End Set
    End Property
    Private ReadOnly Property Title As String
        Get
            Return _Title
        End Get
    End Property
    Private ReadOnly Property VideoThumbnail As Image
        Get
            Return _VideoThumbnail
        End Get
    End Property
    Private ReadOnly Property BodyText As String
        Get
            Return _BodyText
        End Get
    End Property
    Private ReadOnly Property VideoURL As String
        Get
            Return _VideoURL
        End Get
    End Property


#End Region 'Public properties
#Region " Event functions "
    ''' <summary>
    ''' Records disposal so that FormDisposed can report it to callers after the form has closed.
    ''' </summary>
    Private Sub VeltaNoToolTipViewer_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        _Disposed = True
    End Sub
    Private Sub VeltaNoToolTipViewer_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Reset on close, so the shared flag reads False once any viewer closes through Close.
        _ToolTipWindowShown = False
    End Sub
#End Region 'Event functions
#Region " VeltaNoToolTipViewer "
    ' Assigning values for text color didn't seen to work until the UseCompatibleTextRendering property
    ' has turned to false for the body text.
#Region " Event functions "
    Private Sub VeltaNoToolTipViewer_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Pressing escape turns visibility off.
        If e.KeyCode = Keys.Escape Then Visible = False
    End Sub
    ''' <summary>
    ''' Click dispatch relies on the hover button that the last MouseMove recorded, not on the press
    ''' location itself.
    ''' </summary>
    Private Sub VeltaNoToolTipViewer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If ButtonsTray.MouseOverButton IsNot Nothing Then
            ProcessButtonClick(ButtonsTray.MouseOverButton)
        End If
    End Sub
    Private Sub VeltaNoToolTipViewer_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove
        ' Lets the tray hit-test the pointer against its drawn buttons and remember which button,
        ' if any, is under it.
        ButtonsTray.SetMouseOverButton(e.Location)
    End Sub
    ''' <summary>
    ''' Draws the rounded frame, a line under the top margin, a line under the header, and then the
    ''' tray. Because every position comes from the current size, the SizeChanged handler
    ''' invalidates after each layout pass.
    ''' </summary>
    Private Sub VeltaNoToolTipViewer_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        ' Image area.
        Dim ImageRectangle As Rectangle = Me.DisplayRectangle
        ' Frame inset by the margin on all sides with a corner radius of 10. A client area 884
        ' wide gives a frame from X 10 that is 864 wide.
        ImageRectangle.X = MarginOffSet
        ImageRectangle.Width -= 2 * MarginOffSet
        ImageRectangle.Y = MarginOffSet
        ImageRectangle.Height -= 2 * MarginOffSet
        Using TitlePen As New Pen(Color.FromArgb(255, 78, 78, 78), 1.0F)
            Using objGraphicsPath As GraphicsPath = VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(ImageRectangle, 10)
                e.Graphics.DrawPath(TitlePen, objGraphicsPath)
            End Using
        End Using
        ' 1 pixel solid lines
        Dim x1 As Integer = MarginOffSet + InsideMarginOffSet
        Dim x2 As Integer = ImageRectangle.Right - InsideMarginOffSet
        Dim y1 As Integer = x1
        ' Five pixels below the header's client bottom, so the line follows the header's height
        ' after its font is rescaled.
        Dim y2 As Integer = HeaderLabel.Top + HeaderLabel.DisplayRectangle.Bottom + 5
        Using LinesPen As New Pen(Color.FromArgb(255, 120, 120, 120), 1.0F)
            e.Graphics.DrawLine(LinesPen, x1, y1, x2, y1)
            e.Graphics.DrawLine(LinesPen, x1, y2, x2, y2)
        End Using
        ButtonsTray.Draw(e.Graphics)
    End Sub
    Private Sub VeltaNoToolTipViewer_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        _ToolTipWindowShown = True
    End Sub
    Private Sub VeltaNoToolTipViewer_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        ' The layout is re-run first, so the repaint that Invalidate triggers uses the new
        ' positions.
        SetDimensionsAndPositions()
        Invalidate()
    End Sub
    ''' <summary>
    ''' Records which tutorial was opened, but only while the session has a current view, and the
    ''' Introduction ID has no statistic. The window is closed before the link is launched, and a
    ''' launch failure is shown as a message.
    ''' </summary>
    Private Sub PlayIconPictureBox_Click(sender As Object, e As EventArgs) Handles PlayIconPictureBox.Click
        ' Stats
        If Session.CurrentView IsNot Nothing Then
            Select Case CurrentToolTipID
                Case VeltaNoTooTipsManager.ToolTipsIDs.UsingPLCs
                    SetUserStat(UserStatsLabels.TutorialsUsingPLCs)
                Case VeltaNoTooTipsManager.ToolTipsIDs.ManagingTerminalStrips
                    SetUserStat(UserStatsLabels.TutorialsManagingTerminalStrips)
                Case VeltaNoTooTipsManager.ToolTipsIDs.BlockGenerator
                    SetUserStat(UserStatsLabels.TutorialsBlockGenerator)
                Case VeltaNoTooTipsManager.ToolTipsIDs.BlockGeneratorCustomBlocks
                    SetUserStat(UserStatsLabels.TutorialsBlockGeneratorCustomBlocks)
                Case VeltaNoTooTipsManager.ToolTipsIDs.CatalogueTools
                    SetUserStat(UserStatsLabels.TutorialsCatalogueTools)
                Case VeltaNoTooTipsManager.ToolTipsIDs.AssigningPartNumbers
                    SetUserStat(UserStatsLabels.TutorialsAssigningPartNumbers)
                Case VeltaNoTooTipsManager.ToolTipsIDs.LinkSymbolsTogether
                    SetUserStat(UserStatsLabels.TutorialsLinkSymbolsTogether)
                Case VeltaNoTooTipsManager.ToolTipsIDs.InsertingSymbols
                    SetUserStat(UserStatsLabels.TutorialsInsertingSymbols)
                Case VeltaNoTooTipsManager.ToolTipsIDs.CreatingSymbols
                    SetUserStat(UserStatsLabels.TutorialsCreatingSymbols)
                Case VeltaNoTooTipsManager.ToolTipsIDs.ProjectManagement
                    SetUserStat(UserStatsLabels.TutorialsProjectManagement)
                Case VeltaNoTooTipsManager.ToolTipsIDs.AutomaticNumbering
                    SetUserStat(UserStatsLabels.TutorialsAutomaticNumbering)
                Case VeltaNoTooTipsManager.ToolTipsIDs.InsertingAndLinkingOPRs
                    SetUserStat(UserStatsLabels.TutorialsInsertingAndLinkingOPRs)
                Case VeltaNoTooTipsManager.ToolTipsIDs.InsertingConnections
                    SetUserStat(UserStatsLabels.TutorialsInsertingConnections)
                Case VeltaNoTooTipsManager.ToolTipsIDs.InsertingMulticoreCables
                    SetUserStat(UserStatsLabels.TutorialsInsertingMulticoreCables)
            End Select
        End If
        Close()
        ' Ref for start paramaters and more: https://developers.google.com/youtube/player_parameters?playerVersion=HTML5
        ' or https://developers.google.com/youtube/player_parameters?playerVersion=HTML5#autoplay
        Try
            ' Opens the tip's link in the default handler. An empty link from an unlisted tip ID
            ' would throw here and land in the handler below.
            System.Diagnostics.Process.Start(VideoURL)
        Catch ex As Exception
            Session.ShowMessage("There was an issue starting your default browser." & vbNewLine &
                                vbNewLine &
                                "Error detail: " & ex.Message,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub PlayIconPictureBox_MouseEnter(sender As Object, e As EventArgs) Handles PlayIconPictureBox.MouseEnter
        MouseOverPlayIcon = True
        ' Repaints only the icon, so the hover shade appears without redrawing the whole form.
        PlayIconPictureBox.Invalidate()
    End Sub
    Private Sub PlayIconPictureBox_MouseLeave(sender As Object, e As EventArgs) Handles PlayIconPictureBox.MouseLeave
        MouseOverPlayIcon = False
        PlayIconPictureBox.Invalidate()
    End Sub
    ''' <summary>
    ''' Draws a half-transparent grey disc over the icon while the pointer is on it. The pie sweeps
    ''' the full 360 degrees and starts one pixel outside the box, so the antialiased edge covers
    ''' the icon's border.
    ''' </summary>
    Private Sub PlayIconPictureBox_Paint(sender As Object, e As PaintEventArgs) Handles PlayIconPictureBox.Paint
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        If MouseOverPlayIcon Then
            Using SemiTransparentBrush As New SolidBrush(Color.FromArgb(128, 78, 78, 78))
                e.Graphics.FillPie(SemiTransparentBrush, -1, -1, PlayIconPictureBox.Width + 1, PlayIconPictureBox.Height + 1, 0, 360)
            End Using
        End If
    End Sub
#End Region ' Event functions



#End Region ' VeltaNoToolTipViewer
End Class
