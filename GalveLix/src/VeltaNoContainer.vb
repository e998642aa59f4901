' Hosts arbitrary content in an inner panel, RealArea, which sits inside a viewport panel,
' DisplayedArea, with two VeltaNoScrollBar controls docked to the right and bottom edges. In plain
' mode, the scroll bars move RealArea to negative coordinates, or they shift the VerticalOffSet of
' a child VeltaNoTreeView. When RealArea holds a VeltaNoGraphicalDisplay, the container switches
' to zoom-and-pan mode: wheel input changes the display's ZoomRatio and OffSet instead of moving
' RealArea, and ZoomAll fits the main element into view. Controls added after the constructor are
' moved into RealArea, and their resizes keep RealArea sized and the scroll ratios current. Wheel
' input this container cannot use is passed up to an enclosing container.
Imports ElviNo
Imports System.ComponentModel
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports ElviNo.VeltaNoInterfaces
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Button
''' <summary>
''' Cloison modulable
''' </summary>
''' <remarks></remarks>
Public Class VeltaNoContainer
    Inherits System.Windows.Forms.Panel
    Implements VeltaNoInterfaces.IVeltaNoScrollableControl

    ''' <summary>
    ''' Each zoom step multiplies or divides ZoomRatio by this factor. For example, 1.0 becomes 1.15
    ''' when zooming in and about 0.8696 when zooming out.
    ''' </summary>
    Private Const cstZoomDevider As Single = 1.15
    ''' <summary>
    ''' Pixels the graphical display's OffSet moves for one wheel notch while Ctrl or Shift is held.
    ''' </summary>
    Private Const cstGraphicalScrollDelta As Integer = 40

    ''' <summary>
    ''' Stays True until the constructor ends. While it is True, ControlAdded leaves the
    ''' constructor's own panels and bars as direct children, and CalculateRatios does nothing.
    ''' </summary>
    Public Property InitialisationOccuring As Boolean = True

    ''' <summary>
    ''' DisplayedArea fills whatever space the docked bars leave. RealArea lives inside it,
    ''' auto-sizes to its content, and is scrolled by changing its Location.
    ''' </summary>
    Private WithEvents _DisplayedArea As New Panel
    Private WithEvents _RealArea As New Panel
    Private WithEvents _VerticalScrollBar As New VeltaNoScrollBar(16)
    Private WithEvents _HorizontalScrollBar As New VeltaNoScrollBar(16)
    Private _MinimumWidth As Integer = cstMinimalThumbnailMargin
    Private _ZoomInProcess As Boolean = False

    Private _PaddingColor As Color
    Private _RoundedCorners As Boolean = True
    ''' <summary>
    ''' RealArea location at the last move counted as significant by UpdateLastPositionIfneeded.
    ''' </summary>
    Private _LastPosition As Point
    ''' <summary>
    ''' When True, ChildContentMouseEnter does not move focus to RealArea.
    ''' </summary>
    Private _CancelSetFocus As Boolean
    Private _ScrollZoomEnabled As Boolean = True

    Private Const cstMinimalThumbnailMargin As Integer = 20
    Private _ImageThumbnail As Image
    ''' <summary>
    ''' Set by SetBackGroundImage(Nothing) so that DrawThumbnailImage paints the NoPreview icon
    ''' instead of a thumbnail.
    ''' </summary>
    Private _NothingToPreview As Boolean = False

    ''' <summary>
    ''' Both theme colours start empty and are filled on the first read of BackGroundColor.
    ''' </summary>
    Private _StandardBackGroundColor As Color
    Private _DarkModeBackGroundColor As Color

    ''' <summary>
    ''' The ControlAdded handler fires for each Add here, but InitialisationOccuring is still True,
    ''' so the bars and DisplayedArea stay direct children of the container.
    ''' </summary>
    Public Sub New()
        VerticalScrollBar.Orientation = VeltaNoScrollBar.Orientations.Vertical
        VerticalScrollBar.Dock = System.Windows.Forms.DockStyle.Right
        VerticalScrollBar.Visible = False
        Me.Controls.Add(VerticalScrollBar)

        HorizontalScrollBar.Orientation = VeltaNoScrollBar.Orientations.Horizontal
        HorizontalScrollBar.Dock = System.Windows.Forms.DockStyle.Bottom
        HorizontalScrollBar.Visible = False
        Me.Controls.Add(HorizontalScrollBar)

        Me.Controls.Add(DisplayedArea)
        DisplayedArea.Dock = System.Windows.Forms.DockStyle.Fill
        DisplayedArea.BackColor = Color.Transparent
        DisplayedArea.Controls.Add(RealArea)
        ' Native auto-scrolling is off because scrolling is done by moving RealArea from the
        ' custom bars' PositionChanged handlers. AutoSize lets RealArea grow to fit its content.
        RealArea.AutoScroll = False
        RealArea.AutoSize = True
        RealArea.BackColor = Color.Transparent
        RealArea.Location = New System.Drawing.Point(0, 0)
        InitialisationOccuring = False
    End Sub

    Private ReadOnly Property DisplayedArea As System.Windows.Forms.Panel
        Get
            Return _DisplayedArea
        End Get
    End Property

    Public ReadOnly Property RealArea As Panel
        Get
            Return _RealArea
        End Get
    End Property

    Public ReadOnly Property VerticalScrollBar As VeltaNoScrollBar
        Get
            Return _VerticalScrollBar
        End Get
    End Property

    Public ReadOnly Property HorizontalScrollBar As VeltaNoScrollBar
        Get
            Return _HorizontalScrollBar
        End Get
    End Property

    ''' <summary>
    ''' True exactly when RealArea contains a VeltaNoGraphicalDisplay. This one test switches wheel
    ''' handling, position checks and background drawing between zoom mode and plain scrolling.
    ''' </summary>
    Public ReadOnly Property AllowZoom As Boolean
        Get
            If ChildGraphicalDisplay Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Property MinimumWidth As Integer
        Get
            Return _MinimumWidth
        End Get
        Set(ByVal value As Integer)
            _MinimumWidth = value
        End Set
    End Property

    Public Property ZoomInProcess As Boolean
        Get
            Return _ZoomInProcess
        End Get
        Set(ByVal value As Boolean)
            _ZoomInProcess = value
        End Set
    End Property

    ''' <summary>
    ''' A later BackColorChanged resets DisplayedArea.BackColor to the container's BackColor. The
    ''' Paint handler keeps that colour equal to BackGroundColor, so this padding colour holds only
    ''' until then.
    ''' </summary>
    Public Property PaddingColor As System.Drawing.Color
        Get
            Return _PaddingColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            _PaddingColor = value
            Me.DisplayedArea.BackColor = value
        End Set
    End Property

    Public Property PaddingBackGroundImage As Image
        Get
            Return Me.DisplayedArea.BackgroundImage
        End Get
        Set(ByVal value As Image)
            Me.DisplayedArea.BackgroundImageLayout = ImageLayout.Stretch
            Me.DisplayedArea.BackgroundImage = value
        End Set
    End Property

    Public Property RoundedCorners As Boolean
        Get
            Return _RoundedCorners
        End Get
        Set(ByVal value As Boolean)
            _RoundedCorners = value
        End Set
    End Property

    Private Property LastPosition As System.Drawing.Point
        Get
            Return _LastPosition
        End Get
        Set(ByVal value As System.Drawing.Point)
            _LastPosition = value
        End Set
    End Property

    ''' <summary>
    ''' Walks up the parent chain and returns the first control that is a Form or a subclass of
    ''' Form. Returns Nothing if the chain ends without one.
    ''' </summary>
    Public ReadOnly Property ParentForm As Form
        Get
            If Me.Parent Is Nothing Then Return Nothing
            Dim CurrentParent As Control = Me.Parent
            Do
                If CurrentParent.GetType Is GetType(Form) Or CurrentParent.GetType.IsSubclassOf(GetType(Form)) Then
                    Return CType(CurrentParent, Form)
                Else
                    If CurrentParent.Parent Is Nothing Then Return Nothing
                    CurrentParent = CurrentParent.Parent
                End If
            Loop
        End Get
    End Property

    Public ReadOnly Property ParentVeltaNoForm As VeltaNoForm
        Get
            Return VeltaNoControlDisplayTools.GetParentVeltaNoForm(Me)
        End Get
    End Property

    Public Property CancelSetFocus As Boolean
        Get
            Return _CancelSetFocus
        End Get
        Set(ByVal value As Boolean)
            _CancelSetFocus = value
        End Set
    End Property

    Public Property ScrollZoomEnabled As Boolean
        Get
            Return _ScrollZoomEnabled
        End Get
        Set(ByVal value As Boolean)
            _ScrollZoomEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Every read scans RealArea.Controls again and returns the first VeltaNoGraphicalDisplay
    ''' found. Methods that read it several times repeat the scan each time.
    ''' </summary>
    Private ReadOnly Property ChildGraphicalDisplay As VeltaNoGraphicalDisplay
        Get
            For Each CurrentControl As Control In Me.RealArea.Controls
                If TypeOf CurrentControl Is VeltaNoGraphicalDisplay Then
                    Return TryCast(CurrentControl, VeltaNoGraphicalDisplay)
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Same scan as ChildGraphicalDisplay, but it looks for the first VeltaNoTreeView.
    ''' </summary>
    Private ReadOnly Property ChildTreeView As VeltaNoTreeView
        Get
            For Each CurrentControl As Control In Me.RealArea.Controls
                If TypeOf CurrentControl Is VeltaNoTreeView Then
                    Return TryCast(CurrentControl, VeltaNoTreeView)
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reading Width throws for an image that can no longer be used, such as a disposed one. In
    ''' that case the cached reference is dropped and Nothing is returned, so callers never draw a
    ''' dead image.
    ''' </summary>
    Private Property ImageThumbnail As Image
        Get
            If _ImageThumbnail IsNot Nothing Then
                Try
                    Dim TestImage As Integer = _ImageThumbnail.Width
                Catch ex As Exception
                    _ImageThumbnail = Nothing
                End Try
            End If
            Return _ImageThumbnail
        End Get
        Set(ByVal value As Image)
            _ImageThumbnail = value
        End Set
    End Property

    Private Property NothingToPreview As Boolean
        Get
            Return _NothingToPreview
        End Get
        Set(ByVal value As Boolean)
            _NothingToPreview = value
        End Set
    End Property

    ''' <summary>
    ''' Starting at the parent, returns the nearest ancestor that implements
    ''' IVeltaNoScrollableControl, or Nothing when none does.
    ''' </summary>
    Public ReadOnly Property NextVeltaNoScrollableControl As IVeltaNoScrollableControl
        Get
            Dim CurrentControl As Control = Me.Parent
            Do
                Dim MyNextVeltaNoScrollableControl As IVeltaNoScrollableControl = TryCast(CurrentControl, IVeltaNoScrollableControl)
                If MyNextVeltaNoScrollableControl IsNot Nothing Then
                    Return MyNextVeltaNoScrollableControl
                Else
                    CurrentControl = CurrentControl.Parent
                    If CurrentControl Is Nothing Then
                        Return Nothing
                    End If
                End If
            Loop
        End Get
    End Property

    Public ReadOnly Property GetView As VeltaNoView
        Get
            Return VeltaNoControlDisplayTools.GetViewForVeltaNoControl(Me)
        End Get
    End Property

    ''' <summary>
    ''' A colour still empty at first read causes both theme colours to be seeded. Session.DarkMode
    ''' then picks which one is returned.
    ''' </summary>
    Private ReadOnly Property BackGroundColor As Color
        Get
            If _StandardBackGroundColor.IsEmpty Or _DarkModeBackGroundColor.IsEmpty Then
                _StandardBackGroundColor = Color.FromArgb(255, 245, 245, 245)
                _DarkModeBackGroundColor = Color.FromArgb(255, 78, 78, 78)
            End If
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case True
                    Return _DarkModeBackGroundColor
                Case Else
                    Return _StandardBackGroundColor
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Each ratio is visible size divided by content size. For example, a DisplayedArea 300 wide
    ''' over a RealArea 600 wide gives a horizontal ratio of 0.5. It runs only in plain mode after
    ''' construction, and zero content sizes are skipped. A tree view keeps RealArea at viewport
    ''' size and scrolls itself, so its TreeViewHeight is used as the content height instead.
    ''' </summary>
    Public Sub CalculateRatios()
        If ChildGraphicalDisplay Is Nothing Then
            If InitialisationOccuring = False Then
                If RealArea.Width <> 0 Then
                    Me.HorizontalScrollBar.Ratio = (Me.DisplayedArea.Width / RealArea.Width)
                End If
                If RealArea.Height <> 0 Then
                    If ChildTreeView Is Nothing Then
                        Me.VerticalScrollBar.Ratio = (Me.DisplayedArea.Height / RealArea.Height)
                    Else
                        Me.VerticalScrollBar.Ratio = (Me.DisplayedArea.Height / ChildTreeView.TreeViewHeight)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub ProcessScroll(ByVal e As MouseEventArgs)
        Select Case AllowZoom
            Case True
                ProcessScrollWithZoom(e)
            Case Else
                ProcessScrollWithoutZoom(e)
        End Select
    End Sub

    ''' <summary>
    ''' Delta is reduced to its sign, so -120 becomes -1 and 240 becomes 1. Ctrl picks the
    ''' horizontal bar and anything else picks the vertical one. Position is treated as a fraction,
    ''' 0 at the start and 1 at the end. When the chosen bar is hidden or already at the end it
    ''' would move toward, the same event is handed to the container found for the parent, which
    ''' repeats this check.
    ''' </summary>
    Private Sub ProcessScrollWithoutZoom(ByVal e As MouseEventArgs)
        If e.Delta = 0 Then Exit Sub
        Dim Delta As Integer = CInt(e.Delta / Math.Abs(e.Delta))
        Dim CurrentScrollBar As VeltaNoScrollBar = Nothing
        Dim VeltaNoContainer As VeltaNoContainer
        Select Case True
            Case My.Computer.Keyboard.CtrlKeyDown
                CurrentScrollBar = HorizontalScrollBar
            Case Else
                CurrentScrollBar = VerticalScrollBar
        End Select
        ' Receives wheel input this container cannot use. If Nothing is returned, that input is
        ' dropped.
        VeltaNoContainer = VeltaNoControlDisplayTools.GetVeltaNoContainer(Me.Parent)
        Select Case Delta
            Case -1
                If CurrentScrollBar.Position = 1 Or Not CurrentScrollBar.Visible Then
                    If VeltaNoContainer IsNot Nothing Then
                        VeltaNoContainer.ProcessScrollWithoutZoom(e)
                    End If
                Else
                    CurrentScrollBar.Scroll(e)
                End If
            Case Else
                If CurrentScrollBar.Position = 0 Or Not CurrentScrollBar.Visible Then
                    If VeltaNoContainer IsNot Nothing Then
                        VeltaNoContainer.ProcessScrollWithoutZoom(e)
                    End If
                Else
                    CurrentScrollBar.Scroll(e)
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Ctrl pans horizontally and Shift pans vertically, by cstGraphicalScrollDelta per notch. A
    ''' plain wheel zooms, but only when none of the display's chamfer, scaling, rotate or
    ''' orientable connection points modes is active.
    ''' </summary>
    Private Sub ProcessScrollWithZoom(ByVal e As MouseEventArgs)
        Select Case True
            Case My.Computer.Keyboard.CtrlKeyDown
                If Not AllowZoom Then
                    Me.HorizontalScrollBar.Scroll(e)
                Else
                    GraphicEditorScroll(e.Delta, False)
                End If
            Case My.Computer.Keyboard.ShiftKeyDown
                If Not AllowZoom Then
                    Me.VerticalScrollBar.Scroll(e)
                Else
                    GraphicEditorScroll(e.Delta, True)
                End If
            Case Else
                If ChildGraphicalDisplay.ChamferRectangleCornersEnabled = False And
                    ChildGraphicalDisplay.ScalingEnabled = False And
                    ChildGraphicalDisplay.RotateEnabled = False And
                    ChildGraphicalDisplay.OrientableConnectionPointsWindowDisplayed = False Then
                    ' This point becomes the anchor that ZoomFromScroll keeps stationary while the
                    ' ratio changes.
                    Dim MouseLocation As Point = Me.PointToClient(e.Location)
                    MouseLocation.Offset(Me.ParentVeltaNoForm.Location)
                    MouseLocation.Offset(New Point(0, cstMinimalThumbnailMargin))
                    ZoomFromScroll(MouseLocation, e.Delta, cstZoomDevider)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Records the model point under MouseLocation, changes the ratio, then maps that model point
    ''' back to display coordinates. It shifts OffSet by the difference so the same point stays
    ''' under the mouse. ZoomOccuring is raised before the zero-delta and missing-source checks.
    ''' </summary>
    Public Sub ZoomFromScroll(ByVal MouseLocation As Point, ByVal Delta As Integer, Optional ByVal devider As Single = cstZoomDevider)
        If Not ScrollZoomEnabled Then Exit Sub
        If Not AllowZoom Then Exit Sub
        Raise_ZoomOccuring()
        If Delta = 0 Then Exit Sub
        If ChildGraphicalDisplay.SourceVeltaNoGraphicalElement Is Nothing Then Exit Sub
        Dim PreviousPosition As Point = ChildGraphicalDisplay.RootGraphicalEditorItem.GetScaledMousePosition(MouseLocation, False)
        Select Case True
            Case Delta < 0
                ChildGraphicalDisplay.ZoomRatio = ChildGraphicalDisplay.ZoomRatio / devider
            Case Else
                ChildGraphicalDisplay.ZoomRatio = ChildGraphicalDisplay.ZoomRatio * devider
        End Select
        Dim NewPosition As Point = ChildGraphicalDisplay.RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(PreviousPosition, True)
        ' Suppose the anchor was at X 200 and the zoomed point lands at X 230. Then DX is 30, and
        ' subtracting it from OffSet.X brings the point back to 200. The Y correction is computed
        ' the other way round because OffSet.Y moves opposite to screen Y, as in ManualMoveDisplay
        ' and GraphicEditorScroll.
        Dim DXCorrection As Integer = NewPosition.X - MouseLocation.X
        Dim DYCorrection As Integer = MouseLocation.Y - NewPosition.Y
        ChildGraphicalDisplay.OffSet = New Point(ChildGraphicalDisplay.OffSet.X - DXCorrection, ChildGraphicalDisplay.OffSet.Y - DYCorrection)
        ChildGraphicalDisplay.AdjustCurrentMousePositionAfterDisplayChange()
        Raise_ZoomFinished()
    End Sub

    ''' <summary>
    ''' Pans the graphical display directly. DeltaX is added to OffSet.X and DeltaY is subtracted
    ''' from OffSet.Y, matching the inverted vertical convention used elsewhere. Does nothing in
    ''' plain mode.
    ''' </summary>
    Public Sub ManualMoveDisplay(ByVal DeltaX As Integer, ByVal DeltaY As Integer)
        If ChildGraphicalDisplay Is Nothing Then Exit Sub
        Dim ReferencePosition As Point = ChildGraphicalDisplay.MousePositionBeforeDisplayChange
        Dim PreviousPosition As Point = ChildGraphicalDisplay.OffSet
        ChildGraphicalDisplay.OffSet = New Point(ChildGraphicalDisplay.OffSet.X + DeltaX, ChildGraphicalDisplay.OffSet.Y - DeltaY)
        ChildGraphicalDisplay.AdjustCurrentMousePositionAfterDisplayChange()
        ChildGraphicalDisplay.Invalidate()
    End Sub

    ''' <summary>
    ''' Returns a legal scroll origin for one axis. Content smaller than the view is centred: a view
    ''' of 400 over content of 300 gives 50. Otherwise NewPos is clamped between DisplayedDimension
    ''' - RealDimension - ContextualScrollBarWidth and 0. For a view of 400, content of 1000 and a
    ''' bar of 16, -700 becomes -616 and 10 becomes 0. When AllowZoom is False, the first Case
    ''' matches with no Return, so the result is the Integer default of 0.
    ''' </summary>
    Private Function VerifyNewPosition(ByVal NewPos As Integer, ByVal DisplayedDimension As Integer, ByVal RealDimension As Integer, ByVal ContextualScrollBarWidth As Integer) As Integer
        Select Case True
            Case Me.AllowZoom = False
            Case RealDimension <= DisplayedDimension
                Return CInt((DisplayedDimension - RealDimension) / 2)
            Case NewPos < DisplayedDimension - RealDimension - ContextualScrollBarWidth
                Return DisplayedDimension - RealDimension - ContextualScrollBarWidth
            Case NewPos > 0
                Return 0
            Case Else
                Return NewPos
        End Select
    End Function

    ''' <summary>
    ''' Marks both bars as moved externally and sets ZoomInProcess, which stops _RealArea_Move from
    ''' forcing repaints during the zoom. Every zoom path in this class starts here and ends with
    ''' Raise_ZoomFinished.
    ''' </summary>
    Private Sub Raise_ZoomOccuring()
        Me.ZoomInProcess = True
        Me.HorizontalScrollBar.ExternalMove = True
        Me.VerticalScrollBar.ExternalMove = True
        RaiseEvent ZoomOccuring()
    End Sub

    ''' <summary>
    ''' The flags are cleared before the refresh and the event, so they are reset even if a
    ''' ZoomFinished handler throws. Any exception from this block is swallowed.
    ''' </summary>
    Private Sub Raise_ZoomFinished()
        Try
            Me.HorizontalScrollBar.ExternalMove = False
            Me.VerticalScrollBar.ExternalMove = False
            Me.ZoomInProcess = False
            RealArea.Refresh()
            RaiseEvent ZoomFinished()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Viewport size minus the bar thickness. The thickness is subtracted whether or not the bar is
    ''' currently visible.
    ''' </summary>
    Public ReadOnly Property DisplayedWidth As Integer
        Get
            Return Me.DisplayedArea.Width - VerticalScrollBar.ScrollBarWidth
        End Get
    End Property

    Public ReadOnly Property DisplayedHeight As Integer
        Get
            Return Me.DisplayedArea.Height - HorizontalScrollBar.ScrollBarWidth
        End Get
    End Property

    ''' <summary>
    ''' Uses a 10 pixel threshold on either axis. From a last position of (0,0), a move to (0,-8)
    ''' returns False and keeps (0,0); a move to (0,-12) returns True and stores it. Small moves
    ''' therefore build up until their total passes the threshold.
    ''' </summary>
    Private Function UpdateLastPositionIfneeded(ByVal CurrentPosition As Point) As Boolean
        Dim SignificantPositionChange As Integer = 10
        If Math.Abs(LastPosition.X - CurrentPosition.X) > SignificantPositionChange Or Math.Abs(LastPosition.Y - CurrentPosition.Y) > SignificantPositionChange Then
            LastPosition = CurrentPosition
            Return True
        Else
            Return False
        End If
    End Function

    Private ReadOnly Property OwnerForm As Form
        Get
            Dim CurrentParent As Control = Me.Parent
            While True
                If CurrentParent Is Nothing Then
                    Return Nothing
                Else
                    If CurrentParent.GetType Is GetType(Form) Or CurrentParent.GetType.IsSubclassOf(GetType(Form)) Then Return DirectCast(CurrentParent, Form)
                    CurrentParent = CurrentParent.Parent
                End If
            End While
        End Get
    End Property

    ''' <summary>
    ''' Fits the main element's ExtendedDisplayedArea into the display and centres it. For example,
    ''' a display of 800x600 and an area of 400x500 give ratios 2.0 and 1.2. The smaller, 1.2,
    ''' scales the area to 480x600, which gives an offset of (160, 0).
    ''' </summary>
    Public Sub ZoomAll(Optional ByVal Gradual As Boolean = False)
        If Gradual Then
            GradualZoomAll()
        Else
            'Il faut que le display principal soit défini
            If ChildGraphicalDisplay Is Nothing Then Exit Sub
            If ChildGraphicalDisplay.MainVeltaNoGraphicalElement Is Nothing Then Exit Sub
            If ChildGraphicalDisplay.MainVeltaNoGraphicalElement.ExtendedDisplayedArea.Width = 0 Or ChildGraphicalDisplay.MainVeltaNoGraphicalElement.ExtendedDisplayedArea.Width = 0 Then Exit Sub
            ChildGraphicalDisplay.ZoomWindowEnabled = False
            Raise_ZoomOccuring()
            Dim XRatio As Double = ChildGraphicalDisplay.Width / ChildGraphicalDisplay.MainVeltaNoGraphicalElement.ExtendedDisplayedArea.Width
            Dim YRatio As Double = ChildGraphicalDisplay.Height / ChildGraphicalDisplay.MainVeltaNoGraphicalElement.ExtendedDisplayedArea.Height
            Dim MinimumRatio As Double
            Select Case True
                Case XRatio < YRatio
                    MinimumRatio = XRatio
                Case Else
                    MinimumRatio = YRatio
            End Select
            ChildGraphicalDisplay.ZoomRatio = CSng(MinimumRatio)
            Dim XCenter As Integer = CInt((ChildGraphicalDisplay.Width - (ChildGraphicalDisplay.MainVeltaNoGraphicalElement.ExtendedDisplayedArea.Width * MinimumRatio)) / 2)
            Dim YCenter As Integer = CInt((ChildGraphicalDisplay.Height - (ChildGraphicalDisplay.MainVeltaNoGraphicalElement.ExtendedDisplayedArea.Height * MinimumRatio)) / 2)
            ChildGraphicalDisplay.OffSet = New Point(XCenter, YCenter)
            Raise_ZoomFinished()
        End If
    End Sub

    ''' <summary>
    ''' Animates from the current zoom and offset toward the fit that ZoomAll computes, using
    ''' straight-line steps. It ends by calling ZoomAll to snap exactly onto the fit and to raise
    ''' the zoom events, which the animation loop itself never raises. An exception in the loop ends
    ''' the animation early, but ZoomAll still runs.
    ''' </summary>
    Public Sub GradualZoomAll()
        If Not RealArea.Visible Then Exit Sub
        If ChildGraphicalDisplay Is Nothing OrElse Not ChildGraphicalDisplay.Visible OrElse Not ChildGraphicalDisplay.Enabled Then Exit Sub
        Try
            ChildGraphicalDisplay.ZoomWindowEnabled = False
            Dim InitialZoom As Single = ChildGraphicalDisplay.ZoomRatio
            Dim XRatio As Double = ChildGraphicalDisplay.Width / ChildGraphicalDisplay.MainVeltaNoGraphicalElement.ExtendedDisplayedArea.Width
            Dim YRatio As Double = ChildGraphicalDisplay.Height / ChildGraphicalDisplay.MainVeltaNoGraphicalElement.ExtendedDisplayedArea.Height
            Dim MinimumRatio As Double
            Select Case True
                Case XRatio < YRatio
                    MinimumRatio = XRatio
                Case Else
                    MinimumRatio = YRatio
            End Select
            ' One timed refresh estimates the cost of each animation frame.
            Dim TestStopWatch As New Stopwatch
            TestStopWatch.Start()
            Me.Refresh()
            TestStopWatch.Stop()

            'Nombre d'itérations pour que le Zoom soit effectué en environ 350 millisecondes, 1 au moins
            Dim IterationsCount As Integer = CInt(350 / TestStopWatch.ElapsedMilliseconds)
            ' A 50 ms refresh gives 7 steps, and any refresh longer than 350 ms gives a single
            ' step. A 0 ms refresh makes 350/0 infinite, CInt throws, and the Catch sends control
            ' straight to ZoomAll.
            If IterationsCount < 1 Then IterationsCount = 1

            Dim CurrentZoomRatio As Double = ChildGraphicalDisplay.ZoomRatio
            Dim ZoomRatioIncrement As Double = (MinimumRatio - InitialZoom) / IterationsCount

            Dim CurrentOffSet As Point = ChildGraphicalDisplay.OffSet
            Dim XCenter As Integer = CInt((ChildGraphicalDisplay.Width - (ChildGraphicalDisplay.MainVeltaNoGraphicalElement.ExtendedDisplayedArea.Width * MinimumRatio)) / 2)
            Dim YCenter As Integer = CInt((ChildGraphicalDisplay.Height - (ChildGraphicalDisplay.MainVeltaNoGraphicalElement.ExtendedDisplayedArea.Height * MinimumRatio)) / 2)
            ' The offset steps are kept as Double and accumulated, so rounding happens only when
            ' each Point is built and does not add up over the steps.
            Dim XOffSetAbsoluteIncrement As Double = (XCenter - CurrentOffSet.X) / CDbl(IterationsCount)
            Dim YOffSetAbsoluteIncrement As Double = (YCenter - CurrentOffSet.Y) / CDbl(IterationsCount)

            Dim CurrentXOffSet As Double = CurrentOffSet.X
            Dim CurrentYOffSet As Double = CurrentOffSet.Y
            For i As Integer = 1 To IterationsCount
                CurrentXOffSet += XOffSetAbsoluteIncrement
                CurrentYOffSet += YOffSetAbsoluteIncrement
                ChildGraphicalDisplay.OffSet = New Point(CInt(CurrentXOffSet), CInt(CurrentYOffSet))
                CurrentZoomRatio += ZoomRatioIncrement
                ChildGraphicalDisplay.ZoomRatio = CSng(CurrentZoomRatio)
                Me.Refresh()
            Next
        Catch ex As Exception

        End Try
        ZoomAll()
    End Sub

    ''' <summary>
    ''' Delta is reduced to its sign and multiplied by cstGraphicalScrollDelta. A vertical pan
    ''' subtracts from OffSet.Y and a horizontal pan adds to OffSet.X. A zero Delta produces NaN,
    ''' CInt throws, and the Catch swallows it, so only the Invalidate below runs.
    ''' </summary>
    Private Sub GraphicEditorScroll(ByVal Delta As Integer, ByVal Vertical As Boolean)
        Try
            If ChildGraphicalDisplay Is Nothing Then Exit Sub
            Dim Increment As Integer = CInt((Delta / Math.Abs(Delta)) * cstGraphicalScrollDelta)
            Select Case Vertical
                Case True
                    ChildGraphicalDisplay.OffSet = New Point(ChildGraphicalDisplay.OffSet.X, ChildGraphicalDisplay.OffSet.Y - Increment)
                Case Else
                    ChildGraphicalDisplay.OffSet = New Point(ChildGraphicalDisplay.OffSet.X + Increment, ChildGraphicalDisplay.OffSet.Y)
            End Select
            ChildGraphicalDisplay.AdjustCurrentMousePositionAfterDisplayChange()
        Catch ex As Exception
        End Try
        ChildGraphicalDisplay.Invalidate()
    End Sub

    ''' <summary>
    ''' Passing Nothing switches to the NoPreview icon. Passing an image caches it as the thumbnail
    ''' and clears DisplayedArea's background image so only the thumbnail is drawn. Both paths
    ''' repaint at once.
    ''' </summary>
    Public Sub SetBackGroundImage(ByVal SourceImage As Image)
        If SourceImage Is Nothing Then
            ImageThumbnail = Nothing
            NothingToPreview = True
            Me.Refresh()
        Else
            Me.DisplayedArea.BackgroundImage = Nothing
            ImageThumbnail = SourceImage
            NothingToPreview = False
            Me.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Called from the Paint handlers of both DisplayedArea and RealArea. The thumbnail is drawn if
    ''' one is cached. Otherwise the NoPreview icon is drawn if that mode is set, and if neither
    ''' applies nothing is drawn.
    ''' </summary>
    Private Sub DrawThumbnailImage(ByVal DisplayAreaGraphics As Graphics)
        If Not Me.Visible Then Exit Sub
        Dim SourceImage As Image = Nothing
        Dim NoPositionImage As Boolean = False
        If ImageThumbnail IsNot Nothing Then
            SourceImage = ImageThumbnail
        ElseIf NothingToPreview Then
            NoPositionImage = True
            SourceImage = VeltaNoForm.UIIcons("NoPreview")
        Else
            Exit Sub
        End If
        Dim DestinationRectangle As New Rectangle
        DestinationRectangle.Width = SourceImage.Width
        DestinationRectangle.Height = SourceImage.Height
        ' The scale factor is the smaller of the two fit ratios, each leaving
        ' cstMinimalThumbnailMargin pixels in total. For example, an area of 420x320 and an image
        ' of 800x600 give 0.5 on both axes, so the image is drawn at 400x300 at (10,10). Images
        ' smaller than the area are scaled up by the same rule.
        Dim WidthDifference As Double = (Me.DisplayedArea.Width - cstMinimalThumbnailMargin) / DestinationRectangle.Width
        Dim HeightDifference As Double = (Me.DisplayedArea.Height - cstMinimalThumbnailMargin) / DestinationRectangle.Height
        Dim Atenuation As Double
        If WidthDifference > HeightDifference Then
            Atenuation = HeightDifference
        Else
            Atenuation = WidthDifference
        End If
        ' The NoPreview icon keeps its natural size and is only centred.
        If NoPositionImage Then
            DestinationRectangle.Width = SourceImage.Width
            DestinationRectangle.Height = SourceImage.Height
        Else
            DestinationRectangle.Width = CInt(DestinationRectangle.Width * Atenuation)
            DestinationRectangle.Height = CInt(DestinationRectangle.Height * Atenuation)
        End If
        DestinationRectangle.X = CInt((Me.DisplayedArea.Width - DestinationRectangle.Width) / 2)
        DestinationRectangle.Y = CInt((Me.DisplayedArea.Height - DestinationRectangle.Height) / 2)
        DisplayAreaGraphics.DrawImage(SourceImage, DestinationRectangle)
    End Sub

    ''' <summary>
    ''' While Session.SuspendRefresh is set, the whole refresh is skipped, including the children.
    ''' After the base refresh, the graphical display and, in thumbnail mode, DisplayedArea are
    ''' refreshed directly as well.
    ''' </summary>
    Public Overrides Sub Refresh()
        If VeltaNoGlobalStuff.Session.SuspendRefresh Then Exit Sub
        MyBase.Refresh()
        If Not ChildGraphicalDisplay Is Nothing Then
            ChildGraphicalDisplay.Refresh()
        End If
        If Not Me.ImageThumbnail Is Nothing Then
            Me.DisplayedArea.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Paints a top-to-bottom gradient whose colours depend on dark mode. The brush is created on
    ''' every paint and disposed here. It is used only in zoom mode.
    ''' </summary>
    Private Sub DrawDisplayedAreaBackGround(ByVal DisplayedAreaGraphics As Graphics)
        Dim ColorGradient As System.Drawing.Drawing2D.LinearGradientBrush = Nothing
        Select Case VeltaNoGlobalStuff.Session.DarkMode
            Case True
                ColorGradient = New System.Drawing.Drawing2D.LinearGradientBrush(New Point(10, 0), New Point(10, Me.DisplayedArea.DisplayRectangle.Height), Color.FromArgb(255, 100, 100, 100), Color.FromArgb(255, 78, 78, 78))
            Case Else
                ColorGradient = New System.Drawing.Drawing2D.LinearGradientBrush(New Point(10, 0), New Point(10, Me.DisplayedArea.DisplayRectangle.Height), Color.FromArgb(255, 200, 200, 200), Color.FromArgb(255, 100, 100, 100))
        End Select
        DisplayedAreaGraphics.FillRectangle(ColorGradient, DisplayedArea.DisplayRectangle)
        ColorGradient.Dispose()
    End Sub

    ''' <summary>
    ''' Entry point for wheel input routed through IVeltaNoScrollableControl. AllowZoom decides
    ''' between the zoom path and the plain scrolling path.
    ''' </summary>
    Public Sub ReactToMouseScroll(e As MouseEventArgs) Implements IVeltaNoScrollableControl.ReactToMouseScroll
        ProcessScroll(e)
    End Sub

    Public Sub FreezeControlDrawing() Implements IVeltaNoScrollableControl.FreezeControlDrawing

    End Sub

    Public Sub ThawControlDrawing() Implements IVeltaNoScrollableControl.ThawControlDrawing

    End Sub

#Region "Proprety changed"
    ''' <summary>
    ''' Keeps both inner panels the same colour as the container. This also overwrites any earlier
    ''' PaddingColor on DisplayedArea.
    ''' </summary>
    Private Sub VeltaNoContainer_BackColorChanged(sender As Object, e As System.EventArgs) Handles Me.BackColorChanged
        Me.RealArea.BackColor = Me.BackColor
        Me.DisplayedArea.BackColor = Me.BackColor
    End Sub

    ''' <summary>
    ''' After construction, each control added to the container is moved into RealArea, which also
    ''' takes it out of the container's own Controls. Ordinary content gets size, move and
    ''' mouse-enter handlers, and RealArea is resized to fit it. A graphical display and RealArea
    ''' are both docked to fill instead, so RealArea never scrolls and panning goes through OffSet.
    ''' The handlers are attached only to the added control itself, not to its descendants.
    ''' </summary>
    Private Sub VeltaNoContainer_ControlAdded(sender As Object, e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        If Not InitialisationOccuring Then
            Me.RealArea.Controls.Add(e.Control)
            e.Control.BringToFront()
            Dim AddedGraphicDisplay = TryCast(e.Control, VeltaNoGraphicalDisplay)
            If AddedGraphicDisplay Is Nothing Then
                AddHandler e.Control.SizeChanged, AddressOf ContentMovedOrResized
                AddHandler e.Control.Move, AddressOf ContentMovedOrResized
                AddHandler e.Control.MouseEnter, AddressOf ChildContentMouseEnter
                VeltaNoControlDisplayTools.SizeControlBasedOnContent(Me.RealArea, True)
            Else
                AddedGraphicDisplay.Dock = DockStyle.Fill
                Me.RealArea.Dock = DockStyle.Fill
            End If
        End If
    End Sub

    ''' <summary>
    ''' Painting stops when a view exists but is not displayed. The gradient is drawn only in zoom
    ''' mode, and the thumbnail or NoPreview icon is drawn in every mode.
    ''' </summary>
    Private Sub _DisplayedArea_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles _DisplayedArea.Paint
        Dim MyCurrentView As VeltaNoView = Me.GetView
        If MyCurrentView IsNot Nothing Then
            If Not MyCurrentView.IsDisplayed Then
                Exit Sub
            End If
        End If
        If Me.ChildGraphicalDisplay IsNot Nothing Then
            DrawDisplayedAreaBackGround(e.Graphics)
        End If
        Me.DrawThumbnailImage(e.Graphics)
    End Sub

    ''' <summary>
    ''' A tree view is pinned at the origin with the viewport's height, and RealArea is given the
    ''' viewport's size, because the tree scrolls itself through VerticalOffSet. The ratios are
    ''' recalculated afterwards in every case.
    ''' </summary>
    Private Sub _DisplayedArea_SizeChanged(sender As Object, e As System.EventArgs) Handles _DisplayedArea.SizeChanged
        If ChildTreeView IsNot Nothing Then
            ChildTreeView.Height = _DisplayedArea.Height
            ChildTreeView.Location = New Point(0, 0)
            RealArea.Size = _DisplayedArea.Size
        End If
        CalculateRatios()
    End Sub

    ''' <summary>
    ''' Only plain mode reacts here. DisplayedArea is repainted synchronously only after a move
    ''' above the 10 pixel threshold and outside a zoom. Scrolled is raised on every move.
    ''' </summary>
    Private Sub _RealArea_Move(sender As Object, e As System.EventArgs) Handles _RealArea.Move
        If ChildGraphicalDisplay Is Nothing Then
            If UpdateLastPositionIfneeded(CType(sender, Control).Location) And Not ZoomInProcess Then
                If ChildGraphicalDisplay IsNot Nothing Then
                    ChildGraphicalDisplay.Invalidate()
                End If
                DisplayedArea.Update()
            End If
            Raise_Scrolled()
        End If
    End Sub

    Private Sub _RealArea_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles _RealArea.Paint
        Me.DrawThumbnailImage(e.Graphics)
    End Sub

    ''' <summary>
    ''' A zero width or height is replaced by 10x10. That assignment fires this handler again, and
    ''' the nested call computes ratios from non-zero sizes.
    ''' </summary>
    Private Sub _RealArea_SizeChanged(sender As Object, e As System.EventArgs) Handles _RealArea.SizeChanged
        If ChildGraphicalDisplay Is Nothing Then
            If _RealArea.Width = 0 Or _RealArea.Height = 0 Then
                _RealArea.Size = New Size(10, 10)
            End If
            CalculateRatios()
        End If
    End Sub

    Private Sub _HorizontalScrollBar_Click(sender As Object, e As System.EventArgs) Handles _HorizontalScrollBar.Click
        Me.Focus()
    End Sub

    ''' <summary>
    ''' Maps the bar's fraction onto RealArea's X. For example, Position 0.5, RealArea width 1000,
    ''' bar 16 and viewport 400 give -0.5 * 616 = -308.
    ''' </summary>
    Private Sub _HorizontalScrollBar_PositionChanged() Handles _HorizontalScrollBar.PositionChanged
        If ChildGraphicalDisplay Is Nothing Then
            Me.RealArea.Location = New System.Drawing.Point(CInt(-Me.HorizontalScrollBar.Position * (Me.RealArea.Width + Me.HorizontalScrollBar.ScrollBarWidth - Me.DisplayedArea.Width)), RealArea.Location.Y)
        End If
    End Sub

    Private Sub _VerticalScrollBar_Click(sender As Object, e As System.EventArgs) Handles _VerticalScrollBar.Click
        Me.Focus()
    End Sub

    ''' <summary>
    ''' In plain mode the fraction maps onto RealArea's Y, the same way as the horizontal bar.
    ''' </summary>
    Private Sub _VerticalScrollBar_PositionChanged() Handles _VerticalScrollBar.PositionChanged
        If ChildGraphicalDisplay Is Nothing Then
            If ChildTreeView Is Nothing Then
                Me.RealArea.Location = New System.Drawing.Point(RealArea.Location.X, CInt(-Me.VerticalScrollBar.Position * (Me.RealArea.Height + Me.VerticalScrollBar.ScrollBarWidth - Me.DisplayedArea.Height)))
            Else
                ' For a tree view, the double negation makes VerticalOffSet equal Position * (bar
                ' + TreeViewHeight - viewport height), which is zero or positive. An open text
                ' editor is moved by the change in offset so it stays on its row: going from 100
                ' to 150 calls Move(-50).
                Dim PreviousOffSet As Integer = ChildTreeView.VerticalOffSet
                ChildTreeView.VerticalOffSet = 0 - CInt(-Me.VerticalScrollBar.Position * (Me.VerticalScrollBar.ScrollBarWidth + ChildTreeView.TreeViewHeight - Me.DisplayedArea.Height))
                If ChildTreeView.TextValueEditor.Visible Then
                    ChildTreeView.TextValueEditor.Move(PreviousOffSet - ChildTreeView.VerticalOffSet)
                End If
                ChildTreeView.Invalidate()
            End If
        End If
    End Sub

    Private Sub VeltaNoContainer_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
    End Sub

    ''' <summary>
    ''' Registers this container as the control under the mouse on its parent VeltaNoForm, when
    ''' there is one.
    ''' </summary>
    Private Sub VeltaNoContainer_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If Me.ParentVeltaNoForm IsNot Nothing Then Me.ParentVeltaNoForm.ControlUnderMouse = Me
    End Sub

    Private Sub VeltaNoContainer_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
    End Sub

    Private Sub _HorizontalScrollBar_SliderClick() Handles _HorizontalScrollBar.SliderClick
        Me.Focus()
    End Sub

    Private Sub _VerticalScrollBar_SliderClick() Handles _VerticalScrollBar.SliderClick
        Me.Focus()
    End Sub

    ''' <summary>
    ''' In thumbnail mode, RealArea is made to cover the viewport at the origin. Invalidating
    ''' afterwards re-centres and rescales the thumbnail.
    ''' </summary>
    Private Sub VeltaNoContainer_SizeChanged(sender As Object, e As System.EventArgs) Handles Me.SizeChanged
        If Me.ImageThumbnail IsNot Nothing Then
            Me.RealArea.Width = Me.DisplayedArea.Width
            Me.RealArea.Height = Me.DisplayedArea.Height
            Me.RealArea.Location = New Point(0, 0)
        End If
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Attached to each ordinary child in ControlAdded. It refits RealArea to its content whenever
    ''' a child moves or resizes, and does nothing in zoom mode.
    ''' </summary>
    Private Sub ContentMovedOrResized(ByVal sender As Object, ByVal e As System.EventArgs)
        If ChildGraphicalDisplay Is Nothing Then
            VeltaNoControlDisplayTools.SizeControlBasedOnContent(Me.RealArea, InitialisationOccuring)
        End If
    End Sub

    ''' <summary>
    ''' Focus moves to RealArea on mouse enter only when the form owning this container is the
    ''' application's active form. Hovering while another form is active leaves focus alone.
    ''' </summary>
    Private Sub ChildContentMouseEnter(sender As Object, e As System.EventArgs)
        If Not CancelSetFocus Then
            If OwnerForm IsNot Nothing Then
                If GetActiveWindow() = OwnerForm.Handle Then
                    Me.RealArea.Focus()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Attaches the same mouse-enter focus handler to a control and, recursively, to all of its
    ''' descendants.
    ''' </summary>
    Private Sub HandleMoveEnterHierarchy(ByVal CurrentControl As Control)
        AddHandler CurrentControl.MouseEnter, AddressOf ChildContentMouseEnter
        For Each CurrentCHildControl As Control In CurrentControl.Controls
            HandleMoveEnterHierarchy(CurrentCHildControl)
        Next
    End Sub

    ''' <summary>
    ''' In zoom mode, hiding RealArea shows the NoPreview icon centred on DisplayedArea, and showing
    ''' it clears that image. In plain mode the background image is always cleared, which also
    ''' removes any PaddingBackGroundImage.
    ''' </summary>
    Private Sub _RealArea_VisibleChanged(sender As Object, e As System.EventArgs) Handles _RealArea.VisibleChanged
        If Not AllowZoom Then
            Me.DisplayedArea.BackgroundImage = Nothing
        Else
            If Not Me._RealArea.Visible Then
                Me.DisplayedArea.BackgroundImageLayout = ImageLayout.Center
                Me.DisplayedArea.BackgroundImage = VeltaNoGlobalStuff.Session.SystemIcons("NoPreview")
            Else
                Me.DisplayedArea.BackgroundImage = Nothing
            End If
        End If
    End Sub

    ' <summary> 
    ' Signature:     Private Shared Function GetActiveWindow() As IntPtr
    ' Description:   Returns a handle to the active window of this application (Zero when none is).
    ' Counter Part:  The user32 function of the same name, which exists only on Windows.
    ' </summary> 
    Private Shared Function GetActiveWindow() As IntPtr
        If Form.ActiveForm Is Nothing Then Return IntPtr.Zero
        Return Form.ActiveForm.Handle
    End Function

#End Region

#Region "Raised events"

    ''' <summary>
    ''' Every zoom path in this class raises ZoomOccuring through Raise_ZoomOccuring and
    ''' ZoomFinished through Raise_ZoomFinished.
    ''' </summary>
    Public Event ZoomOccuring()
    Public Event ZoomFinished()

    ''' <summary>
    ''' Carries RealArea's new Location, whose coordinates are zero or negative once the content has
    ''' been scrolled.
    ''' </summary>
    Public Event Scrolled(ByVal Location As Point)

#End Region

#Region "Events treament"

    Private Sub Raise_Scrolled()
        RaiseEvent Scrolled(Me.RealArea.Location)
    End Sub

#End Region

    ''' <summary>
    ''' Keeps BackColor equal to the theme colour on every paint. The change is made only when the
    ''' colour differs, so the repaint it causes does not assign again. The assignment also fires
    ''' BackColorChanged, which passes the colour on to both inner panels.
    ''' </summary>
    Private Sub VeltaNoContainer_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        If Me.BackColor <> BackGroundColor Then Me.BackColor = BackGroundColor
    End Sub

End Class
