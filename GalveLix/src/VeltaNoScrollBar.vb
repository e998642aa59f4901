' A custom scroll bar drawn as a PictureBox with one child slider control, whose location along
' the track encodes a Position from 0 to 1. Ratio sets the slider length as a fraction of the
' track and hides the whole bar at 1 or more, while Orientation decides which axis is the length.
' Page clicks on the track, wheel steps through Scroll and drags of the slider all go through the
' slider's Position setter, which clamps the location to the track, repaints and raises
' SliderPositionChanged; the bar forwards that as PositionChanged. ExternalMove, when set,
' silences both events, and the resize handler uses it while it puts back the last recorded
' position.
Option Explicit On
Option Infer Off

Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports ElviNo.VeltaNoGlobalStuff
Imports System.Threading.Thread
Public Class VeltaNoScrollBar
    Inherits PictureBox

    ''' <summary>
    ''' Set only from ParentChanged when the parent is a VeltaNoContainer; Ratio needs it and its
    ''' ParentForm before it will store anything.
    ''' </summary>
    Private WithEvents _ParentVeltaNoContainer As VeltaNoContainer
    Private ReadOnly Property ParentVeltaNoContainer As VeltaNoContainer
        Get
            Return _ParentVeltaNoContainer
        End Get
    End Property

    ''' <summary>
    ''' Fraction of the track the slider covers; it starts at 0, so until Ratio is set SliderLenght
    ''' falls back to its minimum.
    ''' </summary>
    Private _Ratio As Double
    Public Property Ratio() As Double
        Get
            Return _Ratio
        End Get
        Set(value As Double)
            ' Changes are dropped, not stored, without a container and form or while that form is
            ' minimized, so a Ratio set then is lost rather than applied later.
            If ParentVeltaNoContainer Is Nothing Then Exit Property
            If ParentVeltaNoContainer.ParentForm Is Nothing Then Exit Property
            If ParentVeltaNoContainer.ParentForm.WindowState = FormWindowState.Minimized Then Exit Property
            If value = _Ratio Then Exit Property
            Dim OldRatio As Double = _Ratio
            _Ratio = value

            ' At 1 or more the bar hides. Example: Ratio 1.2 hides it; Ratio 0.25 shows it with a
            ' slider a quarter of the track long, subject to SliderLenght's minimum.
            If _Ratio >= 1 Then
                Me.Hide()
                ' Makes the form carry out its pending layout at once, with the bar hidden.
                ParentVeltaNoContainer.ParentForm.ResumeLayout(True)
            Else
                Me.Show()
                ' A zero or negative ratio is kept out by restoring the previous value, after Show
                ' has already run.
                If _Ratio <= 0 Then _Ratio = OldRatio
                ' A new ratio changes the slider length, so a position past the end is pulled back
                ' to 1; the slider setter then clamps the location to the new range.
                If Slider.Position > 1 Then Slider.Position = 1
                Slider.Invalidate()
                Me.Invalidate()
                Me.Update()
            End If
        End Set
    End Property

    Private _Orientation As Orientations = Orientations.Vertical
    Enum Orientations
        Vertical
        Horizontal
    End Enum
    Public Property Orientation() As Orientations
        Get
            Return _Orientation
        End Get
        Set(value As Orientations)
            If value = _Orientation Then Exit Property

            ' Both values are read before switching because both getters depend on the
            ' orientation; reassigning them afterwards moves each onto the new axis. Example: a
            ' vertical 16 x 200 bar turned horizontal gets Height 16, then Width 200.
            Dim OldScrollBarWidth As Integer = Me.ScrollBarWidth
            Dim OldScrollBarLength As Integer = Me.ScrollBarLength

            _Orientation = value

            Me.ScrollBarWidth = OldScrollBarWidth
            Me.ScrollBarLength = OldScrollBarLength

            Me.Invalidate()
            Me.Update()
        End Set
    End Property

    ''' <summary>
    ''' Scroll position from 0 at the start to 1 at the end, read from the slider's location.
    ''' </summary>
    Public Property Position() As Double
        Get
            Return Me.Slider.Position
        End Get
        Set(value As Double)
            ' Negative values clamp to 0; the upper end is clamped by the slider setter, which
            ' stops the slider at the track end. The value is also saved in PositionBeforeResize
            ' for the resize handler.
            If value < 0 Then value = 0
            ' The Slider check matters during construction: setting the width raises SizeChanged,
            ' whose handler assigns Position before the slider exists.
            If value >= 0 And Me.Slider IsNot Nothing Then
                Me.PositionBeforeResize = value
                Me.Slider.Position = value
                Me.Invalidate()
            End If
        End Set
    End Property

    Public Property SliderColor() As Color
        Get
            ' An empty Color is returned when no slider exists.
            SliderColor = New Color
            If Me.Slider Is Nothing = False Then
                SliderColor = Me.Slider.Color

            End If
        End Get
        Set(value As Color)
            If Me.Slider Is Nothing = False Then
                Me.Slider.Color = value
                Me.Invalidate()
                Me.Update()
            End If
        End Set
    End Property

    Public Sub New(Optional ScrollBarwidth As Integer = 16)
        MyBase.New()

        ' All painting is done by the control's own paint handlers, with no separate background
        ' erase.
        Me.SetStyle(Windows.Forms.ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(Windows.Forms.ControlStyles.UserPaint, True)

        ' Set before the slider is created; ScrollBarWidth does not touch the slider, and the
        ' SizeChanged this raises reaches Position, which skips a missing slider.
        Me.ScrollBarWidth = ScrollBarwidth

        Me._Slider = New VeltaNoSlider()
        Me.Controls.Add(Me._Slider)

        Me.BorderStyle = Windows.Forms.BorderStyle.None
        Me._Slider.BorderStyle = Windows.Forms.BorderStyle.None
        Me._Slider.BringToFront()


    End Sub

    ''' <summary>
    ''' Cross-section of the bar: Height when horizontal, Width when vertical. ScrollBarLength is
    ''' the other dimension.
    ''' </summary>
    Public Property ScrollBarWidth() As Integer
        Get
            If Me.Orientation = Orientations.Horizontal Then
                Return Me.Height
            Else
                Return Me.Width
            End If
        End Get
        Set(value As Integer)
            If value = Me.ScrollBarWidth Then Exit Property
            If Me.Orientation = Orientations.Horizontal Then
                Me.Height = value
            Else
                Me.Width = value
            End If
            Me.Invalidate()
            Me.Update()
        End Set
    End Property

    Public Property ScrollBarLength() As Integer
        Get
            If Me.Orientation = Orientations.Horizontal Then
                Return Me.Width
            Else
                Return Me.Height
            End If
        End Get
        Set(value As Integer)
            If value = Me.ScrollBarLength Then Exit Property
            If Me.Orientation = Orientations.Horizontal Then
                Me.Width = value
            Else
                Me.Height = value
            End If
            ' Reassigning the slider position keeps its pixel location, up to rounding, but clamps
            ' it back inside a track that just got shorter; this may raise SliderPositionChanged.
            Me.Slider.Position = Me.Slider.Position
            Me.Invalidate()
            Me.Update()
        End Set
    End Property



    Private WithEvents _Slider As VeltaNoScrollBar.VeltaNoSlider
    Private ReadOnly Property Slider() As VeltaNoSlider
        Get
            Return Me._Slider
        End Get
    End Property

    ''' <summary>
    ''' While True, neither PositionChanged nor the slider's SliderPositionChanged is raised, so
    ''' code can move the slider without handlers running.
    ''' </summary>
    Public Property ExternalMove As Boolean
        Get
            Return _ExternalMove
        End Get
        Set(value As Boolean)
            _ExternalMove = value
        End Set
    End Property
    Private _ExternalMove As Boolean

    ''' <summary>
    ''' Last position set through Position or reported by the slider; the SizeChanged handler
    ''' reapplies it, since the slider's pixel location would otherwise stay fixed while the track
    ''' length changes.
    ''' </summary>
    Private Property PositionBeforeResize() As Double
        Get
            Return _PositionBeforeResize
        End Get
        Set(value As Double)
            _PositionBeforeResize = value
        End Set
    End Property
    Private _PositionBeforeResize As Double

    Public Event PositionChanged()

    Private _StandardBackgroundColor As Drawing.Color
    Private _DarkModeBackgroundColor As Drawing.Color
    Private ReadOnly Property BackGroundColor As Drawing.Color
        Get
            ' Both colors are filled in on first read; an empty Color marks them as not yet set.
            If _StandardBackgroundColor.IsEmpty OrElse _DarkModeBackgroundColor.IsEmpty _
                    Then
                _StandardBackgroundColor = Drawing.Color.FromArgb(&HFFF5F5F5)
                _DarkModeBackgroundColor = Drawing.Color.FromArgb(&HFF787878)
            End If
            ' The color is chosen on every read from the session's DarkMode flag.
            Select Case ElviNo.VeltaNoGlobalStuff.Session.DarkMode
                Case True
                    Return _DarkModeBackgroundColor
            End Select
            Return _StandardBackgroundColor
        End Get
    End Property

#Region "MouseClickInteraction"

    Public Event SliderClick()

    Private Sub LargeMovingClicked(e As MouseEventArgs)
        Dim newPosition As Double

        ' One page is the slider's own length turned into a Position fraction. Example: track 200
        ' px, slider 50 px gives 50 / 150 = 0.333; from Position 0.5 a click after the slider goes
        ' to 0.833, location 125, exactly 50 px further.
        Dim largeStep As Double = Me.Slider.SliderLenght / (Me.ScrollBarLength - Me.Slider.SliderLenght)
        Select Case Me.Orientation
            Case Orientations.Horizontal
                ' Only the slider's start is compared, so any click past its start counts as after
                ' it.
                If e.X < Me.Slider.Location.X Then
                    newPosition = Me.Position - largeStep
                Else
                    newPosition = Me.Position + largeStep
                End If
            Case Orientations.Vertical
                If e.Y < Me.Slider.Location.Y Then
                    newPosition = Me.Position - largeStep
                Else
                    newPosition = Me.Position + largeStep
                End If
        End Select
        ' Only the lower bound is clamped here; the slider setter clamps the upper end.
        If newPosition < 0 Then newPosition = 0
        Me.Position = newPosition
    End Sub

    Public Sub Scroll(e As MouseEventArgs)
        ' Each wheel event moves one eighth of the slider length whatever the size of Delta, since
        ' only its sign is used; a positive Delta moves toward 0. Example: track 200, slider 40
        ' gives 40 / 8 / 160 = 0.03125 per event. A hidden bar ignores the wheel.
        If Me.Visible Then Me.Position -= Me.Slider.SliderLenght / 8 / (Me.ScrollBarLength - Me.Slider.SliderLenght) * (e.Delta / Math.Abs(e.Delta))
    End Sub

#End Region

#Region "CustomDrawingStuff"

    Private Sub DrawBorder(ScrollBarGraphics As Drawing.Graphics)
        ' A 1 px line in the slider color along the top edge (horizontal) or left edge (vertical),
        ' inset 2 px at each end; the pen is disposed in Finally even if drawing fails.
        Dim BorderPen As New Pen(Me.SliderColor)
        BorderPen.Width = 1
        Try
            Dim Start, [End] As Point
            Select Case Me.Orientation
                Case Orientations.Horizontal
                    Start = New Point(2, 0)
                    [End] = New Point(Me.Width - 2, 0)
                Case Orientations.Vertical
                    Start = New Point(0, 2)
                    [End] = New Point(0, Me.Height - 2)
            End Select
            ScrollBarGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ScrollBarGraphics.DrawLine(BorderPen, Start, [End])
        Catch ex As Exception
        Finally
            BorderPen.Dispose()

        End Try

    End Sub


#End Region

#Region "CustomEvents"

    Private Sub Raise_PositionChanged()
        ' Suppressed while ExternalMove is set.
        If Me.ExternalMove Then Exit Sub
        RaiseEvent PositionChanged()
    End Sub

    Private Sub Raise_SliderClick()
        RaiseEvent SliderClick()
    End Sub

#End Region

#Region "Events"
    'Mouse

    Private Sub VeltaNoScrollBar_MouseDown(sender As Object, e As MouseEventArgs) Handles MyBase.MouseDown
        ' Clicks inside the slider go to the slider control, so this sees only clicks on the free
        ' track and turns them into page steps.
        Me.LargeMovingClicked(e)
    End Sub

    'Paint
    Private Sub VeltaNoScrollBar_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint
        ' The theme color is applied at paint time, so a DarkMode switch shows on the next
        ' repaint.
        If Me.BackColor <> Me.BackGroundColor Then Me.BackColor = Me.BackGroundColor
    End Sub

    'Slider
    Private Sub _Slider_Click(sender As Object, e As EventArgs) Handles _Slider.Click
        Raise_SliderClick()
    End Sub

    Private Sub _Slider_SliderPositionChanged() Handles _Slider.SliderPositionChanged
        ' Every slider move made without ExternalMove updates the saved position before listeners
        ' are told.
        Me.PositionBeforeResize = Me.Position
        Raise_PositionChanged()
    End Sub

    'Size
    Private Sub VeltaNoScrollBar_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        Select Case Me.Orientation
            Case Orientations.Horizontal
                Me.ScrollBarWidth = Me.Height
                Me.ScrollBarLength = Me.Width
            Case Orientations.Vertical
                Me.ScrollBarWidth = Me.Width
                Me.ScrollBarLength = Me.Height
        End Select
        ' Reapplies the saved fraction to the new track length with events silenced, so a resize
        ' keeps the slider at the same relative spot and raises no PositionChanged. Example: saved
        ' 0.5 with a 50 px slider, track grows from 200 to 300: location goes from 75 to 0.5 x 250
        ' = 125.
        Me.ExternalMove = True
        Me.Position = Me.PositionBeforeResize
        Me.ExternalMove = False
        Me.Refresh()
    End Sub

    'Visibility
    Private Sub VeltaNoScrollBar_ParentChanged(sender As Object, e As EventArgs) Handles MyBase.ParentChanged
        If Me.Parent Is Nothing Then Exit Sub
        ' Only a VeltaNoContainer or a subclass is kept. Another parent leaves the previous
        ' container reference in place, and Ratio depends on it.
        If Me.Parent.GetType Is GetType(GalveLix.VeltaNoContainer) _
                Or Me.Parent.GetType.IsSubclassOf(GetType(GalveLix.VeltaNoContainer)) Then _
            Me._ParentVeltaNoContainer = Me.Parent
    End Sub

    Private Sub VeltaNoScrollBar_VisibleChanged(sender As Object, e As EventArgs) Handles MyBase.VisibleChanged
        ' Hiding and showing both put the slider back at the start; -1 is clamped to 0 by
        ' Position. With ExternalMove off, each raises PositionChanged.
        If Me.Visible = False Then
            Me.Position = -1
        Else
            Me.Position = 0
        End If
    End Sub

#End Region

#Region "Slider"

    ''' <summary>
    ''' The draggable thumb: a child PictureBox that sizes and draws itself in its own paint
    ''' handler, whose location along the parent's length axis is the scroll position.
    ''' </summary>
    Private Class VeltaNoSlider
        Inherits PictureBox

        ''' <summary>
        ''' Minimum extra length beyond the slider's width, in pixels.
        ''' </summary>
        Private Const cstSliderPadding As Integer = 3

#Region "Properties"

        Public ReadOnly Property ParentScrollBar() As VeltaNoScrollBar
            Get

                Dim TMPScrollBar As VeltaNoScrollBar = Nothing
                ' The parent is converted to VeltaNoScrollBar; Nothing is returned before the
                ' slider has been added to a parent.
                If Me.Parent IsNot Nothing Then TMPScrollBar = Me.Parent
                Return TMPScrollBar
            End Get
        End Property

        ''' <summary>
        ''' Re-entry guard for Draw, which resizes the slider while painting.
        ''' </summary>
        Public Property PaintOccuring As Boolean

        Public ReadOnly Property SliderWidth() As Integer
            Get
                If Me.ParentScrollBar Is Nothing Then Return 0
                Dim Width As Integer
                Select Case Me.ParentScrollBar.Orientation
                    Case Orientations.Horizontal
                        ' One pixel less on each side of the bar's cross-section, matching the (1,
                        ' 1) location set when the slider is parented.
                        Width = Me.ParentScrollBar.Height - 2
                    Case Orientations.Vertical
                        Width = Me.ParentScrollBar.Width - 2
                End Select
                Return Width
            End Get
        End Property

        Public ReadOnly Property SliderLenght() As Integer
            Get
                If Me.ParentScrollBar Is Nothing Then Return 0
                Dim Lenght As Integer
                Select Case Me.ParentScrollBar.Orientation
                    Case Orientations.Horizontal
                        ' Example: a 200 px vertical bar with Ratio 0.25 gives 50 px; with Ratio
                        ' 0.05 it gives 10, which the floor below raises.
                        Lenght = Me.ParentScrollBar.Width * Me.ParentScrollBar.Ratio
                    Case Orientations.Vertical
                        Lenght = Me.ParentScrollBar.Height * Me.ParentScrollBar.Ratio
                End Select
                ' Keeps the slider at least 3 px longer than it is wide. Example: a 16 px wide bar
                ' gives width 14 and a minimum length of 17.
                If Lenght < Me.SliderWidth + cstSliderPadding Then Lenght = Me.SliderWidth + cstSliderPadding
                Return Lenght
            End Get
        End Property

        Public Property Position() As Double
            Get
                ' A hidden slider reads as 0.
                If Me.Visible = False Then Return 0
                Try
                    ' When the slider fills the track there is no travel, and the position reads
                    ' as 1 instead of dividing by zero.
                    If Me.ParentScrollBar.ScrollBarLength - Me.SliderLenght = 0 Then Return 1
                    Dim CurrentPosition As Double
                    Select Case Me.ParentScrollBar.Orientation
                        Case Orientations.Horizontal
                            ' Fraction of the available travel. Example: track 200, slider 50,
                            ' location 75 gives 75 / 150 = 0.5.
                            CurrentPosition = Me.Location.X / (Me.ParentScrollBar.ScrollBarLength - Me.SliderLenght)
                        Case Orientations.Vertical
                            CurrentPosition = Me.Location.Y / (Me.ParentScrollBar.ScrollBarLength - Me.SliderLenght)
                    End Select
                    Return CurrentPosition
                Catch ex As Exception
                    ' Any failure, such as no parent scroll bar, reads as 0.
                    Return 0
                End Try
            End Get
            Set(value As Double)
                ' Any exception, for example with no parent scroll bar, is swallowed, leaving the
                ' slider in place and raising nothing.
                Try
                    ' Fraction back to pixels, rounded to Integer. Example: 0.5 on track 200 with
                    ' slider 50 gives 75; 2.0 gives 300, clamped below to 150 so the slider ends
                    ' flush with the track.
                    Dim LocationValue As Integer = value * (Me.ParentScrollBar.ScrollBarLength - Me.SliderLenght)
                    If LocationValue < 0 Then LocationValue = 0
                    If LocationValue >= 0 Then
                        If LocationValue + Me.SliderLenght > Me.ParentScrollBar.ScrollBarLength Then _
                            LocationValue = Me.ParentScrollBar.ScrollBarLength - Me.SliderLenght
                        Select Case Me.ParentScrollBar.Orientation
                            Case Orientations.Horizontal
                                Me.Location = New Point(LocationValue, Me.Location.Y)
                            Case Orientations.Vertical
                                Me.Location = New Point(Me.Location.X, LocationValue)
                        End Select
                        ' The parent is repainted before listeners hear of the move.
                        Me.ParentScrollBar.Refresh()
                        Raise_SliderPositionChanged()
                    End If
                Catch ex As Exception
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Default slider color; the bar's edge line uses it too.
        ''' </summary>
        Private _Color As Color = Drawing.Color.FromArgb(255, 78, 78, 78)
        Public Property Color() As Color
            Get
                Return _Color
            End Get
            Set(value As Color)
                _Color = value
                Me.Invalidate()
                Me.Update()
            End Set
        End Property

        ''' <summary>
        ''' Grab point in slider coordinates, recorded on MouseDown and not updated while dragging.
        ''' </summary>
        Private _OldMousePosition As Point
        Private Property OldMousePosition() As Point
            Get
                Return _OldMousePosition
            End Get
            Set(value As Point)
                _OldMousePosition = value
            End Set
        End Property

#End Region

#Region "CustomDrawingStuff"

        ''' <summary>
        ''' Sizes the slider to SliderLenght by SliderWidth on every paint, then draws a textured
        ''' line with round caps and a capsule-shaped border over it.
        ''' </summary>
        Private Sub Draw(SliderGraphics As Graphics)
            If Me.ParentScrollBar Is Nothing Then Exit Sub
            ' Resizing below can trigger another paint; the flag makes such a nested call return
            ' at once.
            If Me.PaintOccuring Then Exit Sub

            Me.PaintOccuring = True

            Dim HalfSliderWidth As Integer = Me.SliderWidth / 2
            Dim SliderLineBrush As TextureBrush = Nothing
            Dim SliderBorderPen As New Pen(Drawing.Color.FromArgb(&HFF323232), 1)
            Dim SliderLinePen As Pen
            Dim Start, [End] As Point
            Select Case Me.ParentScrollBar.Orientation
                Case Orientations.Horizontal
                    Me.Width = SliderLenght
                    Me.Height = SliderWidth
                    ' The texture image is looked up in VeltaNoForm.UIIcons by key, one per
                    ' orientation.
                    SliderLineBrush = New TextureBrush(VeltaNoForm.UIIcons("HorizontalScrollBarSliderBackGround"))
                    Start = New Point(HalfSliderWidth, HalfSliderWidth)
                    [End] = New Point(Me.SliderLenght - HalfSliderWidth, HalfSliderWidth)
                Case Orientations.Vertical
                    Me.Width = SliderWidth
                    Me.Height = SliderLenght
                    SliderLineBrush = New TextureBrush(VeltaNoForm.UIIcons("VerticalScrollBarSliderBackGround"))
                    Start = New Point(HalfSliderWidth, HalfSliderWidth)
                    [End] = New Point(HalfSliderWidth, Me.SliderLenght - HalfSliderWidth)
            End Select
            ' The line is 6 px narrower than the slider. Example: width 14 gives an 8 px pen
            ' running from 7 to length - 7; its round caps reach 4 px past each end, so the stroke
            ' stops 3 px from the slider edges, the same inset as the border path.
            SliderLinePen = New Drawing.Pen(SliderLineBrush, Me.SliderWidth - 6)
            SliderLinePen.StartCap = Drawing2D.LineCap.Round
            SliderLinePen.EndCap = Drawing2D.LineCap.Round
            ' Drawing errors are swallowed, so PaintOccuring is still reset once the pens and
            ' brush are disposed.
            Try
                SliderGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                SliderGraphics.DrawLine(SliderLinePen, Start, [End])
                'Main Border
                Using SliderBorderPath As GraphicsPath = Me.GetSliderBorderPath
                    SliderGraphics.DrawPath(SliderBorderPen, SliderBorderPath)
                End Using

            Catch ex As Exception
            Finally
                SliderBorderPen.Dispose()
                SliderLineBrush.Dispose()
                SliderLinePen.Dispose()
            End Try
            Me.PaintOccuring = False
        End Sub

        Private Function GetSliderBorderPath() As Drawing2D.GraphicsPath
            Dim MainBorderPath As New System.Drawing.Drawing2D.GraphicsPath()
            ' Used as the width and height of each arc's box, so each rounded end is a half circle
            ' of this diameter.
            Dim cornerradious As Integer = Me.SliderWidth - 6
            Select Case Me.ParentScrollBar.Orientation
                Case Orientations.Horizontal
                    Dim TopLeft As New Point(CInt(Me.SliderWidth / 2) + 3, 3)
                    Dim BottomRight As New Point(Me.SliderLenght - (CInt(Me.SliderWidth / 2) + 3), 3)
                    ' Horizontal: left half circle, straight top edge, right half circle, and
                    ' CloseFigure adds the bottom edge.
                    MainBorderPath.AddArc(3, 3, cornerradious, cornerradious, 90, 180)
                    MainBorderPath.AddLine(TopLeft, BottomRight)
                    MainBorderPath.AddArc(Me.SliderLenght - cornerradious - 3, 3, cornerradious, cornerradious, 270, 180)
                    MainBorderPath.CloseFigure()
                Case Orientations.Vertical
                    Dim TopLeft As New Point(Me.SliderWidth - 3, CInt(Me.SliderWidth / 2))
                    Dim BottomRight As New Point(Me.SliderWidth - 3, Me.SliderLenght - CInt(Me.SliderWidth / 2))
                    ' Vertical: top half circle, straight right edge at x = width - 3, bottom half
                    ' circle, and CloseFigure adds the left edge; the capsule sits 3 px inside the
                    ' slider.
                    MainBorderPath.AddArc(3, 3, cornerradious, cornerradious, 180, 180)
                    MainBorderPath.AddLine(TopLeft, BottomRight)
                    MainBorderPath.AddArc(3, Me.SliderLenght - cornerradious - 3, cornerradious, cornerradious, 0, 180)
                    MainBorderPath.CloseFigure()
            End Select
            Return MainBorderPath
        End Function

        ''' <summary>
        ''' Builds a small closed highlight shape near the top (horizontal) or left (vertical) side,
        ''' using arcs a quarter of the end diameter, placed 15% of the width plus 3 px in from that
        ''' side.
        ''' </summary>
        Private Function GetSliderReflectionBorderPath() As Drawing2D.GraphicsPath
            Dim MainBorderPath As New System.Drawing.Drawing2D.GraphicsPath()
            Dim cornerradious As Integer = Me.SliderWidth - 6
            Dim ArcRadious As Integer = cornerradious / 4
            Select Case Me.ParentScrollBar.Orientation
                Case Orientations.Horizontal
                    Dim TopLeft As New Point(cornerradious, 0.15 * Me.SliderWidth + 3)
                    Dim BottomRight As New Point(Me.SliderLenght - cornerradious, 0.15 * Me.SliderWidth + 3)
                    MainBorderPath.AddArc(TopLeft.X - ArcRadious, TopLeft.Y, ArcRadious, ArcRadious, 90, 180)
                    MainBorderPath.AddLine(TopLeft, BottomRight)
                    MainBorderPath.AddLine(BottomRight.X, BottomRight.Y, BottomRight.X, BottomRight.Y + ArcRadious)
                    MainBorderPath.CloseFigure()
                Case Orientations.Vertical
                    Dim TopLeft As New Point(CInt(0.15 * Me.SliderWidth + 3) + ArcRadious, cornerradious - CInt(0.5 * ArcRadious))
                    Dim BottomRight As New Point(CInt(0.15 * Me.SliderWidth + 3) + ArcRadious, Me.SliderLenght - cornerradious)
                    MainBorderPath.AddArc(TopLeft.X - ArcRadious, TopLeft.Y, ArcRadious, ArcRadious, 180, 180)
                    ' GetLastPoint continues the line from where the arc ended.
                    MainBorderPath.AddLine(MainBorderPath.GetLastPoint, BottomRight)
                    MainBorderPath.AddLine(BottomRight.X, BottomRight.Y, BottomRight.X - ArcRadious, BottomRight.Y)
                    MainBorderPath.CloseFigure()
            End Select
            Return MainBorderPath
        End Function

#End Region

#Region "CustomEvents"

        Public Event SliderPositionChanged()

        Private Sub Raise_SliderPositionChanged()
            ' ExternalMove on the parent silences the event here, so the bar's handler does not
            ' run and does not overwrite PositionBeforeResize.
            If Me.ParentScrollBar.ExternalMove Then Exit Sub
            RaiseEvent SliderPositionChanged()
        End Sub

#End Region

#Region "Events"
        'MouseStuff
        Private Sub MouseMoveSlider(e As MouseEventArgs)
            ' Mouse coordinates are relative to the slider, and the slider moves with the drag, so
            ' the offset from the fixed grab point is how far the cursor has drifted from it;
            ' adding that offset keeps the grabbed spot under the cursor.
            Dim movement As Integer
            Select Case Me.ParentScrollBar.Orientation
                Case Orientations.Horizontal
                    movement = e.X - Me.OldMousePosition.X
                Case Orientations.Vertical
                    movement = e.Y - Me.OldMousePosition.Y
            End Select

            If movement = 0 Then Exit Sub
            ' Pixels to fraction over the travel. Example: 15 px on track 200 with slider 50 adds
            ' 0.1; the setter clamps at both ends.
            Me.Position += movement / (Me.ParentScrollBar.ScrollBarLength - Me.SliderLenght)
        End Sub
        Private Sub VeltaNoSlider_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
            Me.OldMousePosition = e.Location
        End Sub
        Private Sub VeltaNoSlider_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
            ' Capture is held while a mouse button pressed on the slider stays down, so only drags
            ' move it.
            If Me.Capture = False Then Exit Sub
            MouseMoveSlider(e)
        End Sub
        'Paint
        Private Sub Slider_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
            Draw(e.Graphics)

        End Sub
        'Dock
        Private Sub VeltaNoSlider_ParentChanged(sender As Object, e As EventArgs) Handles Me.ParentChanged
            ' Starts the slider filling the parent at (1, 1); Draw sets the real size on the first
            ' paint.
            Me.Width = Me.ParentScrollBar.Width
            Me.Height = Me.ParentScrollBar.Height
            Me.Location = New Point(1, 1)
            Me.BringToFront()
        End Sub

#End Region

    End Class

#End Region

End Class
