' Builds a window caption from stacked picture boxes and a label, and moves, maximizes, restores,
' minimizes and closes the hosting form in response to mouse input on them. The constructor
' creates every piece and wires the handlers: backdrop pieces, logo and caption start drags and
' toggle maximize on double-click, while the three buttons get click and pressed-color handlers
' instead. SizeTitleBar lays everything out from the bar's current width and runs again whenever
' the bar resizes or the caption text changes. Every window action goes through the form found on
' parent change, so that lookup must succeed before any of them is used.
Imports ElviNo.VeltaNoGlobalStuff

''' <summary>
''' A 28 px high title bar built from image pieces, a centered caption and three window buttons. It
''' drags, maximizes and closes the VeltaNoForm it is placed in.
''' </summary>
Public Class VeltaNoFormTitleBar
    Inherits PictureBox

    ''' <summary>
    ''' Backdrop pieces: the three left pieces form a frame behind the logo, and MiddleSection fills
    ''' the rest of the bar's width up to the right edge.
    ''' </summary>
    Private ReadOnly Property LeftSection_Left As New PictureBox
    Private ReadOnly Property LeftSection_Middle As New PictureBox
    Private ReadOnly Property LeftSection_Right As New PictureBox
    Private ReadOnly Property MiddleSection As New PictureBox
    Private ReadOnly Property RightSection_Left As New PictureBox
    Private ReadOnly Property RightSection_Middle As New PictureBox
    Private ReadOnly Property RightSection_Right As New PictureBox

    ''' <summary>
    ''' Public so callers can set the caption directly; its TextChanged handler re-centers it.
    ''' </summary>
    Private WithEvents _FormText As New Label
    Public ReadOnly Property FormText As Label
        Get
            Return _FormText
        End Get
    End Property

    Private ReadOnly Property VeltaNoLogo As New PictureBox

    Private WithEvents _MinimizeIcon As New PictureBox
    Private ReadOnly Property MinimizeIcon As PictureBox
        Get
            Return _MinimizeIcon
        End Get
    End Property

    Private WithEvents _MaximizeOrNormalIcon As New PictureBox
    Private ReadOnly Property MaximizeOrNormalIcon As PictureBox
        Get
            Return _MaximizeOrNormalIcon
        End Get
    End Property

    Private WithEvents _CloseWindowIcon As New PictureBox
    Private ReadOnly Property CloseWindowIcon As PictureBox
        Get
            Return _CloseWindowIcon
        End Get
    End Property

    Private WithEvents _ParentForm As VeltaNoForm
    Private ReadOnly Property ParentForm As VeltaNoForm
        Get
            Return _ParentForm
        End Get
    End Property

    ''' <summary>
    ''' Despite the name, this holds the mouse position at the last press on a drag piece, in that
    ''' piece's own client coordinates. ProcessMouseMove measures drag distance from it.
    ''' </summary>
    Public Property OldFormLocation As Point

    Private Function GetParentForm() As Form
        If Me.Parent Is Nothing Then Return Nothing

        Dim CurControl As Control = Me.Parent

        Do
            If CurControl.GetType Is GetType(Form) _
                Or CurControl.GetType.IsSubclassOf(GetType(Form)) Then Return CurControl

            If CurControl.Parent IsNot Nothing Then
                CurControl = CurControl.Parent
            Else
                Return Nothing
            End If
        Loop
    End Function

    Sub New()
        Height = 28
        Controls.Add(LeftSection_Left)

        LeftSection_Left.Size = New Size(My.Resources.LeftSection_PartLeft.Width, _
                                         My.Resources.LeftSection_PartLeft.Height)
        LeftSection_Left.BackgroundImageLayout = ImageLayout.Center
        LeftSection_Left.BackgroundImage = My.Resources.LeftSection_PartLeft

        Controls.Add(LeftSection_Middle)
        ' The width 60 is only a starting value; SizeTitleBar resets it to the logo's width so the
        ' frame always wraps the logo.
        LeftSection_Middle.Size = New Size(60, 28)
        LeftSection_Middle.BackgroundImageLayout = ImageLayout.Stretch
        LeftSection_Middle.BackgroundImage = My.Resources.LeftSection_PartMiddle


        Controls.Add(LeftSection_Right)
        LeftSection_Right.Size = New Size(My.Resources.LeftSection_PartRight.Width, _
                                          My.Resources.LeftSection_PartRight.Height)
        LeftSection_Right.BackgroundImageLayout = ImageLayout.Center
        LeftSection_Right.BackgroundImage = My.Resources.LeftSection_PartRight


        Controls.Add(MiddleSection)
        MiddleSection.Size = New Size(My.Resources.MiddleSection.Width, My.Resources.MiddleSection.Height)
        MiddleSection.BackgroundImageLayout = ImageLayout.Stretch
        MiddleSection.BackgroundImage = My.Resources.MiddleSection


        Controls.Add(VeltaNoLogo)
        VeltaNoLogo.Size = New Size(135, 20)
        VeltaNoLogo.BackgroundImageLayout = ImageLayout.Center
        VeltaNoLogo.BackgroundImage = My.Resources.VeltaNo_from_header_logo

        Controls.Add(MinimizeIcon)
        MinimizeIcon.Size = New Size(18, 18)
        MinimizeIcon.BackgroundImageLayout = ImageLayout.Center
        MinimizeIcon.BackgroundImage = My.Resources.MinimizeIcon


        Controls.Add(MaximizeOrNormalIcon)
        MaximizeOrNormalIcon.Size = New Size(18, 18)
        MaximizeOrNormalIcon.BackgroundImageLayout = ImageLayout.Center
        MaximizeOrNormalIcon.BackgroundImage = My.Resources.MaximizeIcon


        Controls.Add(CloseWindowIcon)
        CloseWindowIcon.Size = New Size(18, 18)
        CloseWindowIcon.BackgroundImageLayout = ImageLayout.Center
        CloseWindowIcon.BackgroundImage = My.Resources.CloseWindow

        Controls.Add(FormText)
        FormText.AutoSize = True
        ' Families(0) is read here, so a private font family must already be loaded before any
        ' title bar is constructed.
        FormText.Font = New Font(Session.PrivateFonts.Families(0), 12, FontStyle.Bold)
        FormText.ForeColor = Color.FromArgb(255, 78, 78, 78)
        FormText.TextAlign = ContentAlignment.MiddleLeft

        ' Only child controls get handlers, not the bar itself, so dragging works only over its
        ' pieces. The logo and caption are included, so they drag too, while the buttons only
        ' reset the cursor on move.
        For Each CurControl As Control In Controls
            If CurControl IsNot MinimizeIcon _
                And CurControl IsNot MaximizeOrNormalIcon _
                And CurControl IsNot CloseWindowIcon Then

                AddHandler CurControl.MouseMove, AddressOf ProcessMouseMove
                AddHandler CurControl.MouseDown, AddressOf ProcessMouseDown
                AddHandler CurControl.DoubleClick, AddressOf ProcessTitleBarDoubleClick
            Else
                AddHandler CurControl.MouseMove, AddressOf SetMouseCursor
            End If
        Next

        ' A second pass wires the buttons' actions; they never get MouseDown from the drag path,
        ' so pressing a button does not start a drag.
        For Each CurControl As Control In Controls
            If CurControl Is MinimizeIcon _
            Or CurControl Is MaximizeOrNormalIcon _
            Or CurControl Is CloseWindowIcon Then

                AddHandler CurControl.Click, AddressOf ProcessClickOnButtons
                AddHandler CurControl.MouseUp, AddressOf ProcessMouseUpOnButtons
                AddHandler CurControl.MouseDown, AddressOf ProcessMouseDownOnButtons
            End If
        Next
    End Sub

    ''' <summary>
    ''' Order matters: the left pieces are placed before MiddleSection, which starts where they end,
    ''' and the buttons are placed right to left before the caption, which centers between the left
    ''' frame and the minimize button.
    ''' </summary>
    Private Sub SizeTitleBar()
        LeftSection_Left.Location = New Point(0, 0)
        Dim Offset As Integer = LeftSection_Left.Width

        LeftSection_Middle.Width = VeltaNoLogo.Width
        LeftSection_Middle.Location = New Point(Offset, 0)
        Offset += LeftSection_Middle.Width

        LeftSection_Right.Location = New Point(Offset, 0)
        Offset += LeftSection_Right.Width

        ' The logo sits at a fixed spot over the left frame; BringToFront keeps it drawn above the
        ' backdrop pieces that share its area.
        VeltaNoLogo.Location = New Point(11, 5)
        VeltaNoLogo.BringToFront()

        MiddleSection.Location = New Point(LeftSection_Right.Location.X + _
                LeftSection_Right.Width, 0)
        ' MiddleSection stretches from the end of the left frame to the bar's right edge, so the
        ' bar's width drives its size.
        MiddleSection.Size = New System.Drawing.Size(Me.Width _
             - MiddleSection.Location.X, Me.Height)

        ' Buttons are placed right to left, 8 px from the edge, 4 px from the top and 3 px apart.
        ' Example: width 800 puts Close at 774, Maximize at 774 - 18 - 3 = 753 and Minimize at 753
        ' - 21 = 732.
        CloseWindowIcon.Location = New Point(Me.Width - CloseWindowIcon.Width - 8, 4)
        CloseWindowIcon.BringToFront()

        MaximizeOrNormalIcon.Location = New Point(CloseWindowIcon.Location.X - _
                MaximizeOrNormalIcon.Width - 3, 4)
        MaximizeOrNormalIcon.BringToFront()

        MinimizeIcon.Location = New Point(MaximizeOrNormalIcon.Location.X - _
                MinimizeIcon.Width - 3, 4)
        MinimizeIcon.BringToFront()

        ' Centers the caption in the gap rather than in the whole bar. Example: gap from 200 to
        ' 700 and a 100 px text gives 200 + (250 - 50) = 400. CInt rounds a half value to the
        ' nearest even number.
        Dim TextWidth As Integer = TextRenderer.MeasureText(FormText.Text, FormText.Font).Width
        Dim StartPosToMeasure As Integer = LeftSection_Right.Location.X + _
                LeftSection_Right.Width
        Dim StopPosToMeasure As Integer = MinimizeIcon.Location.X
        FormText.Location = New Point(StartPosToMeasure + _
                    CInt((StopPosToMeasure - StartPosToMeasure) / 2 - TextWidth / 2), 2)
        FormText.BringToFront()
    End Sub

    ''' <summary>
    ''' Suspending layout groups the state change and icon swap into one layout pass. The icon
    ''' always shows what the next click will do, so the normal state shows the maximize icon.
    ''' </summary>
    Private Sub NormaliseWindow()
        ParentForm.SuspendLayout()

        ParentForm.WindowState = FormWindowState.Normal
        MaximizeOrNormalIcon.BackgroundImage = My.Resources.MaximizeIcon

        ParentForm.ResumeLayout(True)
    End Sub

    Private Sub MaximizeWindow()
        ParentForm.SuspendLayout()

        ParentForm.WindowState = FormWindowState.Maximized
        MaximizeOrNormalIcon.BackgroundImage = My.Resources.NormalWindowStateIcon

        ParentForm.ResumeLayout(True)
    End Sub

    Private Sub VeltaNoFormTitleBar_ParentChanged(sender As Object, e As EventArgs) Handles Me.ParentChanged
        ' Drag, double-click and the buttons all use ParentForm, so the bar must sit inside a
        ' VeltaNoForm. The caption is copied from the form only here, when the parent changes.
        _ParentForm = VeltaNoControlDisplayTools.GetParentVeltaNoForm(Me)
        If _ParentForm Is Nothing Then Return

        FormText.Text = _ParentForm.Text
    End Sub

    Private Sub VeltaNoFormTitleBar_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        SizeTitleBar()
    End Sub

    Private Sub SetMouseCursor(sender As Object, e As MouseEventArgs)
        Dim SenderControl As Control = sender
        SenderControl.Cursor = Cursors.Default
    End Sub


    ''' <summary>
    ''' Dispatches on which button raised the event by comparing references, since all three share
    ''' this handler.
    ''' </summary>
    Private Sub ProcessClickOnButtons(sender As Object, e As EventArgs)

        Dim SenderPictureBox As PictureBox = sender

        Select Case True
            Case SenderPictureBox Is MinimizeIcon
                ParentForm.WindowState = FormWindowState.Minimized

            Case SenderPictureBox Is MaximizeOrNormalIcon
                ' Only Maximized and Normal toggle; any other state leaves the window unchanged.
                Select Case ParentForm.WindowState
                    Case FormWindowState.Maximized
                        NormaliseWindow()

                    Case FormWindowState.Normal
                        MaximizeWindow()
                End Select

            Case SenderPictureBox Is CloseWindowIcon
                ParentForm.Close()
        End Select
    End Sub

    Private Sub ProcessMouseMove(sender As Object, e As MouseEventArgs)
        Dim SenderControl As Control = sender

        ' While a button is held, the pressed piece keeps the mouse capture, so this is true only
        ' during a drag.
        If SenderControl.Capture Then

            ' The form shifts by how far the cursor moved from the press point. Example: press at
            ' (40,10), move to (55,12), and the form moves 15 right and 2 down. Because the piece
            ' moves with the form, the cursor ends up at (40,10) again, so each move adds only the
            ' new distance.
            ParentForm.Location = New Point(ParentForm.Location.X - _
                        (OldFormLocation.X - e.X), ParentForm.Location.Y - _
                        (OldFormLocation.Y - e.Y))
        End If

        SetMouseCursor(sender, e)
    End Sub

    Private Sub ProcessMouseDown(sender As Object, e As MouseEventArgs)
        ' Recorded on every press, so each drag measures from where that drag began.
        OldFormLocation = e.Location
    End Sub

    Private Sub ProcessMouseDownOnButtons(sender As Object, e As MouseEventArgs)

        Dim SenderPictureBox As PictureBox = sender
        SenderPictureBox.BackColor = Color.LightGray
    End Sub

    Private Sub ProcessMouseUpOnButtons(sender As Object, e As MouseEventArgs)

        Dim SenderPictureBox As PictureBox = sender
        ' Restores the bar's own BackColor rather than Transparent; a later MouseLeave sets
        ' Transparent again.
        SenderPictureBox.BackColor = BackColor
    End Sub

    Private Sub ProcessTitleBarDoubleClick(sender As Object, e As EventArgs)
        ' Same toggle as the maximize button, so a double-click and a button click keep the icon
        ' in step.
        Select Case ParentForm.WindowState
            Case FormWindowState.Maximized
                NormaliseWindow()

            Case FormWindowState.Normal
                MaximizeWindow()
        End Select
    End Sub

    Private Sub _FormText_TextChanged(sender As Object, e As EventArgs) _
        Handles _FormText.TextChanged

        SizeTitleBar()
    End Sub


    Private Sub _CloseWindowIcon_MouseEnter(sender As Object, e As EventArgs) Handles _
                                            _CloseWindowIcon.MouseEnter

        ' Close hovers red, while minimize and maximize hover gray; pressing any button switches
        ' to light gray until release.
        CloseWindowIcon.BackColor = Color.Red
    End Sub

    Private Sub _CloseWindowIcon_MouseLeave(sender As Object, e As EventArgs) Handles _
                                            _CloseWindowIcon.MouseLeave

        CloseWindowIcon.BackColor = Color.Transparent
    End Sub

    Private Sub _MinimizeIcon_MouseEnter(sender As Object, e As EventArgs) Handles _
                                         _MinimizeIcon.MouseEnter

        MinimizeIcon.BackColor = Color.FromArgb(&HFF, &H78, &H78, &H78)
    End Sub

    Private Sub _MinimizeIcon_MouseLeave(sender As Object, e As EventArgs) Handles _
                                         _MinimizeIcon.MouseLeave

        MinimizeIcon.BackColor = Color.Transparent
    End Sub

    Private Sub _MaximizeOrNormalIcon_MouseEnter(sender As Object, e As EventArgs) Handles _
                                                 _MaximizeOrNormalIcon.MouseEnter

        MaximizeOrNormalIcon.BackColor = _
            Color.FromArgb(&HFF, &H78, &H78, &H78)
    End Sub

    Private Sub _MaximizeOrNormalIcon_MouseLeave(sender As Object, e As EventArgs) Handles _
                                                 _MaximizeOrNormalIcon.MouseLeave

        MaximizeOrNormalIcon.BackColor = Color.Transparent
    End Sub
End Class
