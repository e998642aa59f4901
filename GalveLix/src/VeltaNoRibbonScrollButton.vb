' Draws and drives one of the two scroll arrows at the left or right edge of a ribbon, shown while
' the active tab's items tray overflows that side. The owning ribbon passes cursor positions to
' SetMouseOver and calls Draw while painting. Displayed decides from the tray's position whether
' the button is shown, and clears MouseOver when the tray stops overflowing on its side. Setting
' MouseOver to True clears item hover on the active tab and starts a 10 ms timer. Each tick calls
' ScrollItemsTray until the button is hidden or the cursor leaves it. Pens and brushes are shared
' by all instances and are chosen on each call from the session's dark-mode flag.
Imports ElviNo

Public Class VeltaNoRibbonScrollButton

#Region "Constructor"

    ''' <summary>
    ''' When no ribbon is given the fields keep their defaults, so ParentRibbon stays Nothing and
    ''' Orientation stays Left.
    ''' </summary>
    Public Sub New(ByVal ParentRibbon As VeltaNoRibbon, ByVal Orientation As Orientations)

        If ParentRibbon Is Nothing Then
            Exit Sub
        End If

        _ParentRibbon = ParentRibbon
        _Orientation = Orientation

    End Sub

#End Region

#Region "Enum"

    Public Enum Orientations
        Left
        Right
    End Enum

#End Region

#Region "Private var"

    Private _ParentRibbon As VeltaNoRibbon
    Private _Orientation As Orientations

    ''' <summary>
    ''' Holds the button's size and Y, filled on the first read of DisplayedArea; X is rewritten on
    ''' every read.
    ''' </summary>
    Private _CachedDisplayedArea As Rectangle
    Private _MouseOver As Boolean

#End Region

#Region "Properties"

    Private ReadOnly Property ParentRibbon As VeltaNoRibbon
        Get
            Return _ParentRibbon
        End Get
    End Property

    Public ReadOnly Property Orientation As Orientations
        Get
            Return _Orientation
        End Get
    End Property

    Private ReadOnly Property DisplayedArea As Rectangle
        Get

            ' Rectangle.IsEmpty is only true while all four values are zero, and X is set below on
            ' every read, so the size and Y are computed once and then kept even if the ribbon's
            ' height or tab heights change later.
            If _CachedDisplayedArea.IsEmpty Then

                _CachedDisplayedArea = New Rectangle

                _CachedDisplayedArea.Width = CInt(18 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio)

                Dim TallestTabHeight As Integer = GetTallestTabHeight()

                ' Example at a scaling ratio of 1: a ribbon height of 120 and a tallest tab of 25
                ' give a height of 120-25-10 = 85 and a Y of 30, leaving a 5 px margin under the
                ' tabs and above the ribbon's bottom.
                _CachedDisplayedArea.Height = ParentRibbon.Height - TallestTabHeight - CInt(10 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio)
                _CachedDisplayedArea.Y = TallestTabHeight + CInt(5 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio)

            End If

            ' X follows the ribbon's current width, so the right button stays pinned to the right
            ' edge after a resize; with a width of 800 at ratio 1 it is 800-18-5 = 777.
            If Orientation = Orientations.Right Then
                _CachedDisplayedArea.X = ParentRibbon.Width - _CachedDisplayedArea.Width - CInt(5 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio)
            Else
                _CachedDisplayedArea.X = CInt(5 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio)
            End If

            Return _CachedDisplayedArea

        End Get
    End Property

    Private Shared _StandardContourPen As Pen = Nothing
    Private Shared _DarkModeContourPen As Pen = Nothing
    Private ReadOnly Property ContourPen As Pen
        Get

            ' Both pens are built together the first time either is needed and are then reused by
            ' every scroll button; testing both fields keeps the pair consistent.
            If _StandardContourPen Is Nothing OrElse _DarkModeContourPen Is Nothing Then

                Using StandardContourBrush As New SolidBrush(Color.FromArgb(255, 78, 78, 78))
                    _StandardContourPen = New Pen(StandardContourBrush, 2)
                End Using

                Using DarkModeContourBrush As New SolidBrush(Color.FromArgb(255, 230, 230, 230))
                    _DarkModeContourPen = New Pen(DarkModeContourBrush, 2)
                End Using

            End If

            ' DarkMode is read on every call, so switching the session's mode changes the colour
            ' at the next paint without rebuilding the pens.
            Select Case VeltaNoGlobalStuff.Session.DarkMode

                Case False
                    Return _StandardContourPen

                Case True
                    Return _DarkModeContourPen

            End Select

        End Get
    End Property

    Private Shared _StandardArrowPen As Pen = Nothing
    Private Shared _DarkModeArrowPen As Pen = Nothing
    Private ReadOnly Property ArrowPen As Pen
        Get

            If _StandardArrowPen Is Nothing OrElse _DarkModeArrowPen Is Nothing Then

                Using StandardArrowBrush As New SolidBrush(Color.FromArgb(255, 78, 78, 78))
                    ' Width 3 with round caps so the two arrow strokes join smoothly at the tip.
                    _StandardArrowPen = New Pen(StandardArrowBrush, 3)
                    _StandardArrowPen.StartCap = Drawing2D.LineCap.Round
                    _StandardArrowPen.EndCap = Drawing2D.LineCap.Round
                End Using

                Using DarkModeArrowBrush As New SolidBrush(Color.FromArgb(255, 230, 230, 230))
                    _DarkModeArrowPen = New Pen(DarkModeArrowBrush, 3)
                    _DarkModeArrowPen.StartCap = Drawing2D.LineCap.Round
                    _DarkModeArrowPen.EndCap = Drawing2D.LineCap.Round
                End Using

            End If

            Select Case VeltaNoGlobalStuff.Session.DarkMode

                Case False
                    Return _StandardArrowPen

                Case True
                    Return _DarkModeArrowPen

            End Select

        End Get
    End Property

    Private Shared _StandardMouseOverBrush As SolidBrush = Nothing
    Private Shared _DarkModeMouseOverBrush As SolidBrush = Nothing
    Private ReadOnly Property MouseOverBrush As SolidBrush
        Get

            If _StandardMouseOverBrush Is Nothing OrElse _DarkModeMouseOverBrush Is Nothing Then
                ' Alpha 50 makes the hover fill a translucent tint over the gradient background
                ' instead of hiding it.
                _StandardMouseOverBrush = New SolidBrush(Color.FromArgb(50, 78, 78, 78))
                _DarkModeMouseOverBrush = New SolidBrush(Color.FromArgb(50, 230, 230, 230))
            End If

            Select Case VeltaNoGlobalStuff.Session.DarkMode

                Case False
                    Return _StandardMouseOverBrush

                Case True
                    Return _DarkModeMouseOverBrush

            End Select
        End Get
    End Property

    Public Property MouseOver As Boolean
        Get
            Return _MouseOver
        End Get
        Set(value As Boolean)

            ' Ignoring an unchanged value keeps repeated mouse-move calls from restarting the
            ' timer or invalidating on every move.
            If value = MouseOver Then
                Exit Property
            End If

            _MouseOver = value

            ParentRibbon.Invalidate()

            ' Entering the button takes hover away from the active tab's items, because the cursor
            ' can be over only one of them, and then starts scrolling; leaving, or having no
            ' template or active tab, stops the timer.
            If MouseOver AndAlso Not ParentRibbon.RibbonTemplate Is Nothing AndAlso Not ParentRibbon.RibbonTemplate.ActiveTab Is Nothing Then

                ParentRibbon.RibbonTemplate.ActiveTab.OneItemHasMouseOver = False

                ParentRibbon.RibbonTemplate.ClearMouseOverItems()

                InitialiseScrollTimer()

            Else

                ResetScrollTimer()

                ParentRibbon.Invalidate()

            End If

        End Set
    End Property

    ''' <summary>
    ''' Left is shown only while the tray starts left of the ribbon (X below 0), and Right only
    ''' while the tray ends past the ribbon's width. Reading this property has a side effect: when
    ''' the tray does not overflow on its side, it sets MouseOver to False, which stops the scroll
    ''' timer.
    ''' </summary>
    Private ReadOnly Property Displayed As Boolean
        Get

            If ParentRibbon.RibbonTemplate Is Nothing Then
                Return False
            End If

            If ParentRibbon.RibbonTemplate.ActiveTab Is Nothing Then
                Return False
            End If

            Select Case Orientation

                Case Orientations.Left

                    If ParentRibbon.RibbonTemplate.ActiveTab.ItemsTrayDisplayArea.X < 0 Then
                        Return True
                    Else
                        MouseOver = False
                        Return False
                    End If

                Case Else
                    'Right

                    If ParentRibbon.RibbonTemplate.ActiveTab.ItemsTrayDisplayArea.Right > ParentRibbon.Width Then
                        Return True
                    Else
                        MouseOver = False
                        Return False
                    End If

            End Select

        End Get
    End Property

    ''' <summary>
    ''' WithEvents lets _ScrollTimer_Tick handle the Tick event; the timer is created with each
    ''' instance and is released through DisposeScrollTimer.
    ''' </summary>
    Private WithEvents _ScrollTimer As New Timer
    Private ReadOnly Property ScrollTimer As Timer
        Get
            Return _ScrollTimer
        End Get
    End Property

    ''' <summary>
    ''' Gives the hit area used by HitTest. For the left button it is widened 5 px to the left, so
    ''' at ratio 1 it reaches the ribbon's edge: X 5 with width 18 becomes X 0 with width 23. The
    ''' right button keeps the drawn area.
    ''' </summary>
    Private ReadOnly Property ActiveDisplayedArea As Rectangle
        Get

            Dim Res As New Rectangle(DisplayedArea.Location, DisplayedArea.Size)

            Select Case Orientation

                Case Orientations.Left

                    Res.X -= 5
                    Res.Width += 5

            End Select

            Return Res

        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns the greatest Height among the template's tabs, or 0 when there are no tabs or no
    ''' parent ribbon; DisplayedArea uses it to place the button below the tab row.
    ''' </summary>
    Private Function GetTallestTabHeight() As Integer

        Dim Res As Integer = 0

        If ParentRibbon Is Nothing Then
            Return Res
        End If

        For Each Tab As VeltaNoRibbonTab In ParentRibbon.RibbonTemplate.Tabs

            If Tab.Height > Res Then
                Res = Tab.Height
            End If

        Next

        Return Res

    End Function

    ''' <summary>
    ''' Paints nothing while the button is hidden. Order matters: the opaque gradient first covers
    ''' the items tray beneath, then comes the optional hover tint, then the rounded outline, and
    ''' the arrow last on top.
    ''' </summary>
    Public Sub Draw(ByVal RibbonGraphics As Graphics)

        If Not Displayed Then
            Exit Sub
        End If

        DrawBackGround(RibbonGraphics)

        Using ScrollButtonGraphicPath As Drawing2D.GraphicsPath = VeltaNoCommonControlTools.GetRoundedRectangleGraphicsPath(DisplayedArea, 3)

            If MouseOver Then
                RibbonGraphics.FillPath(MouseOverBrush, ScrollButtonGraphicPath)
            End If

            RibbonGraphics.DrawPath(ContourPen, ScrollButtonGraphicPath)

        End Using

        'Draw the arrow here
        DrawArrow(RibbonGraphics)

    End Sub

    ''' <summary>
    ''' Draws a chevron from two strokes that meet at a tip 4 px inside the outer edge, at the
    ''' vertical middle, with arms reaching 8 px inward and 8 px up and down. Example at ratio 1
    ''' with an area at X 5, Y 30, width 18, height 85: CInt(42.5) rounds to 42, so the left tip is
    ''' at (9, 72) and the arms end at (17, 64) and (17, 80).
    ''' </summary>
    Private Sub DrawArrow(ByVal RibbonGraphics As Graphics)

        Dim ArrowBarExtremityLeft As Point
        Dim ArrowBarExtremityUp As Point
        Dim ArrowBarExtremityDown As Point

        Select Case Orientation

            Case Orientations.Left
                ArrowBarExtremityLeft = New Point(DisplayedArea.X + CInt(4 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio), CInt(DisplayedArea.Height / 2) + DisplayedArea.Y)
                ArrowBarExtremityUp = New Point(ArrowBarExtremityLeft.X + CInt(8 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio), ArrowBarExtremityLeft.Y - CInt(8 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio))
                ArrowBarExtremityDown = New Point(ArrowBarExtremityUp.X, ArrowBarExtremityLeft.Y + CInt(8 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio))

            Case Else

                ' The right arrow mirrors the left one: its tip is 4 px left of the right edge and
                ' its arms end 8 px further left.
                ArrowBarExtremityLeft = New Point(DisplayedArea.Right - CInt(4 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio), CInt(DisplayedArea.Height / 2) + DisplayedArea.Y)
                ArrowBarExtremityUp = New Point(ArrowBarExtremityLeft.X - CInt(8 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio), ArrowBarExtremityLeft.Y - CInt(8 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio))
                ArrowBarExtremityDown = New Point(ArrowBarExtremityUp.X, ArrowBarExtremityLeft.Y + CInt(8 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio))

        End Select

        RibbonGraphics.DrawLine(ArrowPen, ArrowBarExtremityUp, ArrowBarExtremityLeft)
        RibbonGraphics.DrawLine(ArrowPen, ArrowBarExtremityDown, ArrowBarExtremityLeft)

    End Sub

    Private Sub DrawBackGround(ByVal RibbonGraphics As Graphics)

        ' The gradient spans only the button's vertical range, running from the ribbon's top to
        ' bottom background colours, so the button blends into the ribbon background.
        Using ScrollButtonBackGroundBrush As New Drawing2D.LinearGradientBrush(New Point(0, DisplayedArea.Y), _
                                                                               New Point(0, DisplayedArea.Bottom), _
                                                                               ParentRibbon.TopBackGroundColor, _
                                                                               ParentRibbon.BottomBackGroundColor)
            RibbonGraphics.FillRectangle(ScrollButtonBackGroundBrush, DisplayedArea)
        End Using

    End Sub

    ''' <summary>
    ''' Tests only the geometry, not whether the button is shown; SetMouseOver adds that check.
    ''' </summary>
    Public Function HitTest(ByVal MousePosition As Point) As Boolean

        If ActiveDisplayedArea.Contains(MousePosition) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns True only when the button is shown and under the cursor, so the caller can tell that
    ''' the pointer belongs to the button; when the tray no longer overflows, Displayed has already
    ''' cleared MouseOver.
    ''' </summary>
    Public Function SetMouseOver(ByVal MousePosition As Point) As Boolean

        If Not Displayed Then
            Return False
        End If

        If HitTest(MousePosition) Then
            MouseOver = True
        Else
            MouseOver = False
        End If

        Return MouseOver

    End Function

    Private Sub InitialiseScrollTimer()
        ' Ticks every 10 ms, and each tick scrolls by 20, so scrolling continues while the cursor
        ' rests on the button.
        ScrollTimer.Interval = 10
        ScrollTimer.Start()
    End Sub

    Public Sub ResetScrollTimer()
        ScrollTimer.Stop()
    End Sub

    Public Sub DisposeScrollTimer()
        If Not _ScrollTimer Is Nothing Then
            _ScrollTimer.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Timer tick: scroll the items tray of the active tab
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub _ScrollTimer_Tick(sender As Object, e As System.EventArgs) Handles _ScrollTimer.Tick

        ' Select Case True runs only the first matching case, so the checks go in order: Displayed
        ' first (which itself may clear MouseOver), then hover, then the template and active tab
        ' before they are used below.
        Dim BooleanSwitch As Boolean = False

        Select Case True

            Case Not Displayed
                BooleanSwitch = True

            Case Not MouseOver
                BooleanSwitch = True

            Case ParentRibbon.RibbonTemplate Is Nothing
                BooleanSwitch = True

            Case ParentRibbon.RibbonTemplate.ActiveTab Is Nothing
                BooleanSwitch = True

        End Select

        If BooleanSwitch Then

            ScrollTimer.Stop()

        Else

            ' Left passes +20 and Right passes -20 to ScrollItemsTray, moving the tray in opposite
            ' directions; ticks stop once the tray no longer overflows on that side, because
            ' Displayed then becomes False.
            Select Case Orientation

                Case Orientations.Left
                    ParentRibbon.RibbonTemplate.ActiveTab.ScrollItemsTray(20)

                Case Else

                    ParentRibbon.RibbonTemplate.ActiveTab.ScrollItemsTray(-20)

            End Select

        End If

    End Sub

#End Region

End Class
