' A ribbon strip docked at the top of its form. It paints a rounded gradient background, the tab
' headers from its template, the active tab and two scroll buttons. Mouse down, move and up are
' passed to the template's HitTest as Click, MouseOver and MouseUp actions. Each real mouse move
' restarts a hover timer, whose ticks send ShowTooltip hit tests in two stages: a short title
' first, then a longer description. Idle items are kept by function call, and the ribbon height
' comes from a cached font measurement that ResetCashedValues clears.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports ElviNo
Imports System.Windows.Forms
Imports ElviNo.VeltaNoInterfaces


Public Class VeltaNoRibbon
    Inherits PictureBox
    Implements VeltaNoInterfaces.IVeltaNoRibbon
    Implements VeltaNoInterfaces.IVeltaNoScrollableControl

#Region "Constants area"

    ''' <summary>
    ''' Grey contour colours for the standard and dark themes. The pens wrap these brushes, and the
    ''' Disposed handler frees all four.
    ''' </summary>
    Private _StandardContourBrush As New SolidBrush(Color.FromArgb(255, 120, 120, 120))
    Private _DarkModeContourBrush As New SolidBrush(Color.FromArgb(255, 160, 160, 160))
    Private _StandardContourPen As New Pen(_StandardContourBrush, 1)
    Private _DarkModeContourPen As New Pen(_DarkModeContourBrush, 1)

#End Region

    ''' <summary>
    ''' No template is set here, so Draw paints only the background and contour and then stops
    ''' inside its Try when it reaches RibbonTemplate.Tabs.
    ''' </summary>
    Public Sub New()

        InitialiseRibbon()

    End Sub
    ''' <summary>
    ''' The template is assigned before InitialiseRibbon, so its ParentRibbon already points back to
    ''' this ribbon.
    ''' </summary>
    Public Sub New(ByVal RibbonTemplate As VeltaNoMenuAndRibbonTemplate)

        Me.RibbonTemplate = RibbonTemplate
        InitialiseRibbon()

    End Sub

    ''' <summary>
    ''' SetHeight needs Session.PrivateFonts to hold at least one family. ResetHover disposes the
    ''' tooltip created just above, sets _ToolTipHelp to Nothing and starts the 500 ms hover timer,
    ''' so ToolTipHelp stays Nothing until ResetTooTip builds a new one.
    ''' </summary>
    Public Sub InitialiseRibbon()
        SetHeight()

        Me.Dock = DockStyle.Top

        _ToolTipHelp = New ToolTip
        ToolTipHelp.InitialDelay = 1000
        ResetHover()

    End Sub

#Region "Properties"

    Public ReadOnly Property RibbonHeight() As Integer Implements IVeltaNoRibbon.RibbonHeight
        Get
            Return Me.Height
        End Get
    End Property

    ''' <summary>
    ''' Select Case True takes the first Case that evaluates True, and when none does, the standard
    ''' brush is returned; the pen and colour properties below work the same way.
    ''' </summary>
    Private ReadOnly Property ContourBrush() As SolidBrush
        Get
            Select Case True
                Case VeltaNoGlobalStuff.Session.DarkMode = True
                    Return _DarkModeContourBrush
            End Select

            Return _StandardContourBrush
        End Get
    End Property

    Private ReadOnly Property ContourPen() As Pen
        Get
            Select Case True
                Case VeltaNoGlobalStuff.Session.DarkMode = True
                    Return _DarkModeContourPen
            End Select

            Return _StandardContourPen
        End Get
    End Property

    Private _DisplayedArea As Rectangle
    ''' <summary>
    ''' Built again on every read. Width and height are one less than the control, so a 200x40
    ''' ribbon gives 0,0,199,39, which puts the one-pixel contour on the last pixel row and column
    ''' instead of past them.
    ''' </summary>
    Private ReadOnly Property DisplayedArea() As Rectangle
        Get

            _DisplayedArea = New Rectangle
            _DisplayedArea.Location = New Point(0, 0)
            _DisplayedArea.Width = Me.Width - 1
            _DisplayedArea.Height = Me.Height - 1

            Return _DisplayedArea

        End Get
    End Property

    ''' <summary>
    ''' The setter writes ParentRibbon on the new template, so the value must not be Nothing.
    ''' </summary>
    Public Property RibbonTemplate() As VeltaNoMenuAndRibbonTemplate
        Get
            Return _RibbonTemplate
        End Get
        Set(ByVal value As VeltaNoMenuAndRibbonTemplate)

            _RibbonTemplate = value
            _RibbonTemplate.ParentRibbon = Me

            Me.Invalidate()

        End Set
    End Property
    Private _RibbonTemplate As VeltaNoMenuAndRibbonTemplate

    Private ReadOnly Property PreviousMouseDownPosition() As Point
        Get
            Return _PreviousMouseDownPosition
        End Get
    End Property
    Private _PreviousMouseDownPosition As Point

    Private ReadOnly Property PreviousMouseMovePosition() As Point
        Get
            Return _PreviousMouseMovePosition
        End Get
    End Property
    Private _PreviousMouseMovePosition As Point

    Private Property HitTestPerforming() As Boolean
        Get
            Return _HitTestPerforming
        End Get
        Set(ByVal value As Boolean)
            _HitTestPerforming = value
        End Set
    End Property
    Private _HitTestPerforming As Boolean

    Public ReadOnly Property RibbonWidth() As Integer Implements IVeltaNoRibbon.RibbonWidth
        Get
            Return Me.Width
        End Get
    End Property

    Public ReadOnly Property ToolTipHelp() As ToolTip Implements IVeltaNoRibbon.ToolTipHelp
        Get
            Return _ToolTipHelp
        End Get
    End Property
    Private _ToolTipHelp As ToolTip

    ''' <summary>
    ''' Assigning the same reference again returns early; otherwise the field is replaced, with no
    ''' other effect.
    ''' </summary>
    Public Property PreviousItemHit() As VeltaNoRibbonItem Implements IVeltaNoRibbon.PreviousItemHit
        Get
            Return _PreviousItemHit
        End Get
        Set(ByVal value As VeltaNoRibbonItem)

            If value Is _PreviousItemHit Then
                Exit Property
            End If

            _PreviousItemHit = value

        End Set
    End Property
    Private _PreviousItemHit As VeltaNoRibbonItem

    Public Property PreviousActiveTabName() As String Implements IVeltaNoRibbon.PreviousActiveTabName
        Get
            Return _PreviousActiveTabName
        End Get
        Set(ByVal value As String)

            _PreviousActiveTabName = value

        End Set
    End Property
    Private _PreviousActiveTabName As String = ""

    ''' <summary>
    ''' Declared WithEvents so _HoverTimer_Tick handles its Tick; a Forms timer ticks on the UI
    ''' thread.
    ''' </summary>
    Private WithEvents _HoverTimer As New Timer

    Private ReadOnly Property HoverTimer() As Timer
        Get
            Return _HoverTimer
        End Get
    End Property

    ''' <summary>
    ''' Looked up again on every read and may be Nothing, which MouseMove checks for;
    ''' ParentFormIsModal reads it without a check.
    ''' </summary>
    Public ReadOnly Property ParentVeltaNoForm() As IVeltaNoUI Implements IVeltaNoRibbon.ParentVeltaNoForm
        Get
            Return VeltaNoControlDisplayTools.GetParentVeltaNoForm(Me)
        End Get
    End Property

    Public ReadOnly Property ParentFormIsModal() As Boolean Implements IVeltaNoRibbon.ParentFormIsModal
        Get
            Return ParentVeltaNoForm.Modal
        End Get
    End Property

    Private ReadOnly Property IdleItems() As Dictionary(Of String, VeltaNoRibbonItem)
        Get
            Return _IdleItems
        End Get
    End Property
    ''' <summary>
    ''' Keyed by FunctionCall, so items that share a function call share one entry, and
    ''' AddToIdleItems keeps the first one added.
    ''' </summary>
    Private _IdleItems As New Dictionary(Of String, VeltaNoRibbonItem)

    ''' <summary>
    ''' Returns the FunctionCall of the first Active item in dictionary enumeration order, or ""
    ''' when none is active; GetCurrentIdleFunction computes the same value.
    ''' </summary>
    Public ReadOnly Property CurrentIdleFunction() As String
        Get

            For Each CurrentIdleItemKeyPair As KeyValuePair(Of String, VeltaNoRibbonItem) In IdleItems
                If CurrentIdleItemKeyPair.Value.Status = VeltaNoRibbonItem.Statuses.Active Then
                    Return CurrentIdleItemKeyPair.Value.FunctionCall
                End If
            Next

            Return ""

        End Get
    End Property

    Private Property ToolTipDisplayed() As Boolean
        Get
            Return _ToolTipDisplayed
        End Get

        Set(ByVal value As Boolean)
            _ToolTipDisplayed = value
        End Set
    End Property
    Private _ToolTipDisplayed As Boolean = False

    Private _StandardBottomBackGroundColor As Color = Color.FromArgb(255, 238, 238, 238)
    Private _DarkModeBottomBackGroundColor As Color = Color.FromArgb(255, 78, 78, 78)
    Public ReadOnly Property BottomBackGroundColor() As Color
        Get
            Select Case True
                Case VeltaNoGlobalStuff.Session.DarkMode = True
                    Return _DarkModeBottomBackGroundColor
            End Select

            Return _StandardBottomBackGroundColor

        End Get
    End Property

    Private _StandardTopBackGroundColor As Color = Color.FromArgb(255, 255, 255, 255)
    Private _DarkModeTopBackGroundColor As Color = Color.FromArgb(255, 100, 100, 100)
    Public ReadOnly Property TopBackGroundColor() As Color
        Get
            Select Case True
                Case VeltaNoGlobalStuff.Session.DarkMode = True
                    Return _DarkModeTopBackGroundColor
            End Select

            Return _StandardTopBackGroundColor

        End Get
    End Property

    Private ReadOnly Property LeftScrollButton() As VeltaNoRibbonScrollButton
        Get
            Return _LeftScrollButton
        End Get
    End Property
    ''' <summary>
    ''' Both scroll buttons are created at field initialisation with a reference to this ribbon,
    ''' before any constructor body runs.
    ''' </summary>
    Private _LeftScrollButton As New VeltaNoRibbonScrollButton(Me, VeltaNoRibbonScrollButton.Orientations.Left)

    Private ReadOnly Property RightScrollButton() As VeltaNoRibbonScrollButton
        Get
            Return _RightScrollButton
        End Get
    End Property
    Private _RightScrollButton As New VeltaNoRibbonScrollButton(Me, VeltaNoRibbonScrollButton.Orientations.Right)

#End Region

#Region "Draw Methods"

    ''' <summary>
    ''' Paint order sets the layering: background, contour, tab header texts, the active tab at full
    ''' width, and the scroll buttons last so they sit on top. Nothing is drawn while threading is
    ''' in process, and an exception leaves the rest of the frame unpainted.
    ''' </summary>
    Private Sub Draw(ByVal RibbonGraphics As Graphics)

        Try

            If VeltaNoThreadingProcess.ThreadingInProcess Then
                Exit Sub
            End If

            RibbonGraphics.SmoothingMode = SmoothingMode.AntiAlias

            'Create the gradient brush to be used to draw the background gradient
            DrawBackGround(RibbonGraphics)
            RibbonGraphics.DrawPath(ContourPen, VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(DisplayedArea, 5))

            'Draw the tab headers
            For Each CurrentTab As VeltaNoRibbonTab In RibbonTemplate.Tabs
                CurrentTab.DrawText(RibbonGraphics)
            Next

            If (RibbonTemplate.ActiveTab IsNot Nothing) Then
                RibbonTemplate.ActiveTab.Draw(RibbonGraphics, Me.Width)
            End If

            LeftScrollButton.Draw(RibbonGraphics)
            RightScrollButton.Draw(RibbonGraphics)

        Catch ex As Exception
        End Try


    End Sub
    Private Sub DrawAutoScrollButtons(ByVal RibbonGraphics As Graphics)

    End Sub
    Private Sub DrawBackGround(ByVal RibbonGraphics As Graphics)
        ' The two points share x=5, so the gradient runs straight down from the top colour at y=0
        ' to the bottom colour at y=Height.
        Using RibbonBackGroundBrush As New LinearGradientBrush(New Point(5, 0), New Point(5, Me.Height), Me.TopBackGroundColor, Me.BottomBackGroundColor)
            RibbonGraphics.FillRectangle(RibbonBackGroundBrush, DisplayedArea)
        End Using
    End Sub

#End Region

#Region "Working methods area"
    Public Sub RibbonInvalidate() Implements IVeltaNoRibbon.RibbonInvalidate
        Me.Invalidate()
    End Sub
    Public Sub RibbonInvalidate(ByVal InvalidatedArea As Rectangle) Implements IVeltaNoRibbon.RibbonInvalidate
        Me.Invalidate(InvalidatedArea)
    End Sub

    ''' <summary>
    ''' The position is raised 20 pixels above the pointer. With ToolTipDisplayed False, a fresh
    ''' tooltip shows only the title. With True, it shows the title, a blank line and the
    ''' description, even while the form is inactive. A blank description shows nothing new, and a
    ''' Nothing description throws on Trim, which the Catch swallows.
    ''' </summary>
    Public Sub SetToolTipText(ByVal ToolTipText As String, ByVal ToolTipDescription As String, ByVal MousePosition As System.Drawing.Point) Implements IVeltaNoRibbon.SetToolTipText

        Try

            MousePosition.Y = MousePosition.Y - 20
            Select Case ToolTipDisplayed

                Case False

                    ResetTooTip()
                    ToolTipHelp.Show(ToolTipText, Me, MousePosition)

                Case True

                    If ToolTipDescription.Trim <> "" Then
                        Dim DescriptionString As String = ToolTipText & vbNewLine & vbNewLine & ToolTipDescription
                        ToolTipHelp.ShowAlways = True
                        ToolTipHelp.Show(DescriptionString, Me, MousePosition)

                    End If

            End Select

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the tooltip instance with one that has no initial delay and clears any text bound
    ''' to the ribbon.
    ''' </summary>
    Private Sub ResetTooTip()

        _ToolTipHelp = New ToolTip
        ToolTipHelp.InitialDelay = 0
        ToolTipHelp.SetToolTip(Me, "")

    End Sub

    ''' <summary>
    ''' Hides and disposes the current tooltip and clears the field. Unless ExtendedDisplay is True,
    ''' it also drops back to the title stage and restarts the hover countdown.
    ''' </summary>
    Private Sub ResetHover(Optional ByVal ExtendedDisplay As Boolean = False)

        Try

            'reset the tooltip
            If ToolTipHelp IsNot Nothing Then
                ToolTipHelp.SetToolTip(Me, "")
                ToolTipHelp.Hide(Me)
                ToolTipHelp.Dispose()
                _ToolTipHelp = Nothing
            End If

            If ExtendedDisplay = False Then
                ToolTipDisplayed = False
                'restart the timer
                HoverTimer.Stop()
                ' After 500 ms without a real move, the first tick asks the template for a
                ' tooltip.
                HoverTimer.Interval = 500
                HoverTimer.Start()
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' PressedKeys holds integer key codes; the template maps them to an item, and the item is run
    ''' as if its icon or menu entry was clicked. No match does nothing.
    ''' </summary>
    Public Sub ExecuteShortCutKeys(ByVal PressedKeys As HashSet(Of Integer))

        Dim NewSignaledItem As VeltaNoRibbonItem

        NewSignaledItem = RibbonTemplate.GetRibbonItemByKeysPressed(PressedKeys)

        If NewSignaledItem Is Nothing Then
            Exit Sub
        End If

        NewSignaledItem.IconOrMenuClicked()

    End Sub

    ''' <summary>
    ''' Membership is checked only by FunctionCall, not by item identity.
    ''' </summary>
    Public Function IsIdleItem(ByVal RibbonItem As VeltaNoRibbonItem) As Boolean Implements IVeltaNoRibbon.IsIdleItem

        If IdleItems.ContainsKey(RibbonItem.FunctionCall) Then
            Return True
        End If

        Return False

    End Function
    ''' <summary>
    ''' Marks every idle item Inactive but leaves them all registered.
    ''' </summary>
    Public Sub ResetIdleFunctions() Implements IVeltaNoRibbon.ResetIdleFunctions

        For Each CurrentIdleItemKeyPair As KeyValuePair(Of String, VeltaNoRibbonItem) In IdleItems
            CurrentIdleItemKeyPair.Value.Status = VeltaNoRibbonItem.Statuses.Inactive
        Next

    End Sub
    Public Sub AddToIdleItems(ByVal RibbonItem As VeltaNoRibbonItem) Implements IVeltaNoRibbon.AddToIdleItems

        If Not IdleItems.ContainsKey(RibbonItem.FunctionCall) Then
            IdleItems.Add(RibbonItem.FunctionCall, RibbonItem)
        End If

    End Sub
    Public Function GetIdleItemByFunctionCall(ByVal FunctionCall As String) As VeltaNoRibbonItem Implements IVeltaNoRibbon.GetIdleItemByFunctionCall

        If IdleItems.ContainsKey(FunctionCall) Then
            Return IdleItems(FunctionCall)
        End If

        Return Nothing

    End Function
    Public Function GetCurrentIdleFunction() As String Implements IVeltaNoRibbon.GetCurrentIdleFunction

        For Each CurrentIdleItemKeyPair As KeyValuePair(Of String, VeltaNoRibbonItem) In IdleItems
            If CurrentIdleItemKeyPair.Value.Status = VeltaNoRibbonItem.Statuses.Active Then
                Return CurrentIdleItemKeyPair.Value.FunctionCall
            End If
        Next

        Return ""

    End Function

    ''' <summary>
    ''' The ribbon height is the cached reference text height. ResetCashedValues alone does not
    ''' resize the ribbon, because only InitialiseRibbon calls this.
    ''' </summary>
    Private Sub SetHeight()

        Me.Height = ReferenceTextHeight

    End Sub

    Private _ReferenceTextHeight As Integer = -1
    ''' <summary>
    ''' -1 means not yet measured. The first read measures "TEST" in the first private font family,
    ''' at size 75 when item texts are shown and 55 otherwise, and caches the pixel height for later
    ''' reads.
    ''' </summary>
    Public ReadOnly Property ReferenceTextHeight() As Integer

        Get

            Dim FontSize As Single

            If _ReferenceTextHeight >= 0 Then
                Return _ReferenceTextHeight
            End If

            Select Case True

                Case VeltaNoGlobalStuff.Session.ShowRibbonItemTexts = True
                    FontSize = 75

                Case Else
                    FontSize = 55

            End Select

            Using ReferenceRibbonItemTextFont As New Font(VeltaNoGlobalStuff.Session.PrivateFonts.Families(0), FontSize)
                Dim ReferenceTextMeasure As Size = TextRenderer.MeasureText("TEST", ReferenceRibbonItemTextFont)
                _ReferenceTextHeight = ReferenceTextMeasure.Height
            End Using
            Return _ReferenceTextHeight

        End Get

    End Property

#End Region

#Region "Freeze control drawing area"

    ''' <summary>
    ''' Takes a snapshot of the current look and sets it as an unscaled background image drawn from
    ''' the top-left corner. A zero width or height exits first, because Bitmap rejects zero
    ''' dimensions.
    ''' </summary>
    Public Sub FreezeControlDrawing() Implements IVeltaNoScrollableControl.FreezeControlDrawing

        Try

            If Me.Width <= 0 Then
                Exit Sub
            End If

            If Me.Height <= 0 Then
                Exit Sub
            End If

            Dim ControlBitmap As New Bitmap(Me.Width, Me.Height)
            Me.DrawToBitmap(ControlBitmap, Me.DisplayRectangle)
            Me.BackgroundImageLayout = ImageLayout.None
            Me.BackgroundImage = ControlBitmap

        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' The image is read before being detached so the snapshot bitmap can still be disposed.
    ''' </summary>
    Public Sub ThawControlDrawing() Implements IVeltaNoScrollableControl.ThawControlDrawing
        Dim ControlBitmap As Image = Me.BackgroundImage
        Me.BackgroundImage = Nothing
        If ControlBitmap Is Nothing = False Then
            ControlBitmap.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Clears the cached height so the next ReferenceTextHeight read measures again, for example
    ''' after the font size setting changes.
    ''' </summary>
    Public Sub ResetCashedValues()

        _ReferenceTextHeight = -1

    End Sub
#End Region

#Region "Event Procedures area"

    ''' <summary>
    ''' Frees the tooltip, hover timer, contour pens and brushes, and the scroll buttons' timers.
    ''' </summary>
    Private Sub VeltaNoRibbon_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

        'Dispose the tooltiphelp
        If _ToolTipHelp IsNot Nothing Then
            _ToolTipHelp.Dispose()
        End If

        'dispose the HoverTimer
        _HoverTimer.Dispose()

        'dispose the contour pens and brushes
        _DarkModeContourPen.Dispose()
        _StandardContourPen.Dispose()
        _DarkModeContourBrush.Dispose()
        _StandardContourBrush.Dispose()

        'dispose the scroll timers
        If _LeftScrollButton IsNot Nothing Then
            _LeftScrollButton.DisposeScrollTimer()
        End If

        If _RightScrollButton IsNot Nothing Then
            _RightScrollButton.DisposeScrollTimer()
        End If

    End Sub

    ''' <summary>
    ''' The recorded press position lets MouseMove skip hover hit tests at exactly the point where
    ''' the button went down.
    ''' </summary>
    Private Sub VeltaNoRibbon_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

        If VeltaNoThreadingProcess.ThreadingInProcess Then
            Exit Sub
        End If

        _PreviousMouseDownPosition = e.Location

        ' Preform hit test
        If Not RibbonTemplate Is Nothing Then
            RibbonTemplate.HitTest(e.Location, VeltaNoMenuAndRibbonTemplate.VeltaNoRibbonMouseActions.Click)
        End If

    End Sub

    ''' <summary>
    ''' Clears the template's mouse-over state, hides the tooltip and stops the scroll and hover
    ''' timers, so no tooltip appears after the pointer has left.
    ''' </summary>
    Private Sub VeltaNoRibbon_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave

        If RibbonTemplate IsNot Nothing Then

            RibbonTemplate.ClearMouseOverItems()
            If ToolTipHelp IsNot Nothing Then
                ToolTipHelp.Hide(Me)
                _ToolTipHelp = Nothing
            End If

        End If

        LeftScrollButton.ResetScrollTimer()
        RightScrollButton.ResetScrollTimer()

        HoverTimer.Stop()

    End Sub

    ''' <summary>
    ''' The ribbon registers itself as the parent form's control under the mouse on every move. A
    ''' move to the same point exits before ResetHover, so repeated events do not restart the hover
    ''' countdown.
    ''' </summary>
    Private Sub VeltaNoRibbon_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

        Try

            If VeltaNoThreadingProcess.ThreadingInProcess Then
                Exit Sub
            End If

            If Not ParentVeltaNoForm Is Nothing Then
                ParentVeltaNoForm.ControlUnderMouse = Me
            End If

            If e.Location = _PreviousMouseMovePosition Then
                Exit Sub
            End If

            ResetHover()

            'Record the new location
            _PreviousMouseMovePosition = e.Location

            If PreviousMouseDownPosition <> e.Location Then

                ' The scroll buttons get the move first; because of OrElse, the right button is
                ' not asked when the left one reports mouse over. Either hit stops the template
                ' hit test.
                If LeftScrollButton.SetMouseOver(e.Location) = True OrElse RightScrollButton.SetMouseOver(e.Location) = True Then
                    Exit Sub
                End If

                ' While the control has mouse capture, no MouseOver hit test is sent.
                If Me.Capture = False Then
                    RibbonTemplate.HitTest(e.Location, VeltaNoMenuAndRibbonTemplate.VeltaNoRibbonMouseActions.MouseOver)
                End If

            End If

        Catch ex As Exception
        End Try

    End Sub

    Private Sub VeltaNoRibbon_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp

        If VeltaNoThreadingProcess.ThreadingInProcess Then
            Exit Sub
        End If

        ' A release over either scroll button is not passed on to the template.
        If LeftScrollButton.MouseOver = True OrElse RightScrollButton.MouseOver = True Then
            Exit Sub
        End If

        'HitTest
        If Not RibbonTemplate Is Nothing Then RibbonTemplate.HitTest(e.Location, VeltaNoMenuAndRibbonTemplate.VeltaNoRibbonMouseActions.MouseUp)

    End Sub

    Private Sub VeltaNoRibbon_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        Draw(e.Graphics)

    End Sub

    Private Sub VeltaNoRibbon_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        ' Clips the control to a rounded rectangle with radius 5, so corners outside the contour
        ' are not painted.
        Me.Region = New Region(VeltaNoControlDisplayTools.GetRoundedRectangleGraphicsPath(Me.DisplayRectangle, 5))
    End Sub

    ''' <summary>
    ''' While the pointer is over a scroll button, the tick is ignored and the timer keeps running.
    ''' Otherwise, the first tick sends ShowTooltip with ToolTipDisplayed False, then sets it True
    ''' and rearms for 1500 ms. The next tick sends a second ShowTooltip in the description stage
    ''' and stops the timer. So a resting pointer gets the title at 500 ms and the description 1500
    ''' ms later.
    ''' </summary>
    Private Sub _HoverTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _HoverTimer.Tick

        If LeftScrollButton.MouseOver = True OrElse RightScrollButton.MouseOver = True Then
            Exit Sub
        End If

        If Me.Visible Then

            HoverTimer.Stop()

            'Preform hit test
            If Not RibbonTemplate Is Nothing Then
                RibbonTemplate.HitTest(PreviousMouseMovePosition, VeltaNoMenuAndRibbonTemplate.VeltaNoRibbonMouseActions.ShowTooltip)
            End If

            If Me.ToolTipDisplayed = False Then
                'display ToolTip
                ToolTipDisplayed = True
                HoverTimer.Interval = 1500
                HoverTimer.Start()
            Else
                HoverTimer.Stop()
            End If

        End If
    End Sub

    ''' <summary>
    ''' The wheel delta scrolls the active tab's item tray; with no template or no active tab,
    ''' nothing happens.
    ''' </summary>
    Public Sub ReactToMouseScroll(ByVal e As MouseEventArgs) Implements IVeltaNoScrollableControl.ReactToMouseScroll

        If RibbonTemplate Is Nothing Then
            Exit Sub
        End If

        If RibbonTemplate.ActiveTab Is Nothing Then
            Exit Sub
        End If

        RibbonTemplate.ActiveTab.ScrollItemsTray(e.Delta)

    End Sub

#End Region

End Class
