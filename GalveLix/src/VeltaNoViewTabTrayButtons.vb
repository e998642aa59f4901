' Draws two kinds of small items on a view tab tray and handles their mouse input: a hamburger
' menu icon pinned to the tray's right edge, and left/right scroll buttons. Neither class is a
' control. The owning tray calls Draw with its Graphics, passes mouse positions to HitTest or
' SetMouseOver, and sets MouseOver; each class answers a MouseOver change by invalidating the
' tray, so the next paint shows the new state. The menu icon's context menu holds two close
' commands plus one entry per open tab, and routes clicks back to the tray. A scroll button
' appears only when tabs overflow on its side; while it is hovered, a timer shifts the tray's
' ItemsTrayDelta by 10 per tick.
Imports System.Environment
Imports System.Windows.Forms

Imports WW
Imports ElviNo

Imports WW.Cad.Drawing
Imports WW.Cad.Drawing.GDI
Imports WW.Cad.DrawingColor
Imports WW.Math
Imports WW.Math.Geometry
Imports WW.Actions

''' <summary>
''' Menu button drawn in an 18-pixel-wide strip at the far right of the tray's tab row. Its colours
''' follow the session's DarkMode flag each time it is drawn.
''' </summary>
Public Class VeltaNoViewTabTrayMenuIcon

  Private ReadOnly _ParentViewTabTray As VeltaNoViewTabTray
  Private _MouseOver As Boolean = False

  Private Const cstCloseAllMenuName As String = "Close all"
  Private Const cstCloseAllButActiveMenuName As String = "Close all except selected one"

  Public Sub New(ParentViewTabTray As VeltaNoViewTabTray)
    _ParentViewTabTray = ParentViewTabTray
  End Sub

  Private ReadOnly Property ParentViewTabTray As VeltaNoViewTabTray
    Get
      Return _ParentViewTabTray
    End Get
  End Property

  ''' <summary>
  ''' Recomputed from the tray's current width on every read, so the icon stays on the right edge
  ''' after a resize. For example, a tray 300 wide gives X = 282 and Width = 18, at TabsTopValue
  ''' with height TabsHeightValue.
  ''' </summary>
  Public ReadOnly Property DisplayedArea As Rectangle
    Get
      Dim ReturnRect As New Rectangle
      ReturnRect.Width = 18
      ReturnRect.Height = ParentViewTabTray.TabsHeightValue
      ReturnRect.X = ParentViewTabTray.Width - ReturnRect.Width
      ReturnRect.Y = ParentViewTabTray.TabsTopValue
      Return ReturnRect
    End Get
  End Property

  Public Property MouseOver As Boolean
    Get
      Return _MouseOver
    End Get
    Set(value As Boolean)
      ' Unchanged values are ignored, so repeated mouse-move updates do not cause repaints. A real
      ' change invalidates the whole tray.
      If value = MouseOver Then Exit Property
      _MouseOver = Value
      ParentViewTabTray.Invalidate()
    End Set
  End Property

  Private WithEvents _ContextMenu As ContextMenuStrip
  ''' <summary>
  ''' Built on first read. The two command items always sit at indexes 0 and 1, and
  ''' InitialiseContextMenu depends on that order when it trims the menu.
  ''' </summary>
  Public ReadOnly Property ContextMenu As ContextMenuStrip
    Get
      If _ContextMenu Is Nothing Then
        _ContextMenu = New ContextMenuStrip

        Dim CloseAllMenuItem As New ToolStripMenuItem(cstCloseAllMenuName)
        AddHandler CloseAllMenuItem.Click, AddressOf _ContextMenu_Click
        ' The click handler routes by Name, not Text. Tab entries are given no Name, so they never
        ' match these command constants, even when a tab's label equals a command's text.
        CloseAllMenuItem.Name = cstCloseAllMenuName
        _ContextMenu.Items.Add(CloseAllMenuItem)

        Dim CloseAllButActiveMenuItem As New ToolStripMenuItem(cstCloseAllButActiveMenuName)
        AddHandler CloseAllButActiveMenuItem.Click, AddressOf _ContextMenu_Click
        CloseAllButActiveMenuItem.Name = cstCloseAllButActiveMenuName
        _ContextMenu.Items.Add(CloseAllButActiveMenuItem)
      End If

      Return _ContextMenu
    End Get
  End Property

  ''' <summary>
  ''' Shape with straight right, bottom and left edges and a rounded top-left corner. The path runs
  ''' top-right to bottom-right to bottom-left, and the arc (radius 5, sweeping 180° to 270°) joins
  ''' on from the left edge. CloseFigure then draws the straight top edge back to the top-right
  ''' start.
  ''' </summary>
  Private Function GetContourPath() As Drawing2D.GraphicsPath
    Dim ReturnGraphicsPath As New Drawing2D.GraphicsPath

    Dim ArcRadius As Integer = 5
    Dim ArcDiameter As Integer = 2 * ArcRadius
    Dim PointBottomLeft As New Point(DisplayedArea.X, DisplayedArea.Bottom)
    Dim PointBottomRight As New Point(DisplayedArea.Right, DisplayedArea.Bottom)
    Dim PointTopRight As New Point(DisplayedArea.Right, DisplayedArea.Y)

    ReturnGraphicsPath.AddLine(PointTopRight, PointBottomRight)
    ReturnGraphicsPath.AddLine(PointBottomRight, PointBottomLeft)
    ReturnGraphicsPath.AddArc(DisplayedArea.Left, DisplayedArea.Top, ArcDiameter, ArcDiameter, 180, 90)
    ReturnGraphicsPath.CloseFigure()

    Return ReturnGraphicsPath
  End Function

  Public Sub Draw(ViewTabTrayGraphics As Graphics)
    DrawBackground(ViewTabTrayGraphics)
    If MouseOver Then
      DrawHamburger(ViewTabTrayGraphics, True)
    Else
      DrawHamburger(ViewTabTrayGraphics)
    End If
  End Sub

  Private Sub DrawBackground(ViewTabTrayGraphics As Graphics)
    ' Anti-aliasing is needed for the curved corner to render smoothly.
    ViewTabTrayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
    Using ItemContourGraphicsPath As Drawing2D.GraphicsPath = GetContourPath()
      Dim SolidBrush As SolidBrush
      ' The background is light in dark mode and dark otherwise, so it contrasts with the tray
      ' around it.
      Select Case VeltaNoGlobalStuff.Session.DarkMode
        Case True
          SolidBrush = New SolidBrush(Color.FromArgb(255, 210, 210, 210))
        Case Else
          SolidBrush = New SolidBrush(Color.FromArgb(255, 78, 78, 78))
      End Select
      ViewTabTrayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
      ViewTabTrayGraphics.FillPath(SolidBrush, ItemContourGraphicsPath)
      SolidBrush.Dispose()
    End Using
  End Sub

  ''' <summary>
  ''' Three 2-pixel round-capped lines at Y+6, Y+10 and Y+14, running from X+5 to Right-4. With X =
  ''' 282 and Right = 300, each line spans x 287 to 296.
  ''' </summary>
  Private Sub DrawHamburger(ViewTabTrayGraphics As Graphics, Optional ForMouseOver As Boolean = False)
    Dim StartXPos As Integer = DisplayedArea.X + 5
    Dim EndXPos As Integer = DisplayedArea.Right - 4
    Dim CurrentYPos As Integer = DisplayedArea.Y + 6
    Dim HamburgerColor As Color
    ' The hover colour pushes the lines further from the background: darker on the light dark-mode
    ' fill, lighter on the dark standard fill.
    If ForMouseOver = True Then
      Select Case VeltaNoGlobalStuff.Session.DarkMode
        Case True
          HamburgerColor = Color.FromArgb(255, 50, 50, 50)
        Case Else
          HamburgerColor = Color.FromArgb(255, 180, 180, 180)
      End Select
    Else
      Select Case VeltaNoGlobalStuff.Session.DarkMode
        Case True
            HamburgerColor = Color.FromArgb(255, 100, 100, 100)
        Case False
            HamburgerColor = Color.FromArgb(255, 220, 220, 220)
      End Select
    End If
    Dim HamburgerPen As New Pen(HamburgerColor, 2)
    HamburgerPen.StartCap = Drawing2D.LineCap.Round
    HamburgerPen.EndCap = Drawing2D.LineCap.Round
    ViewTabTrayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
    For index As Integer = 0 To 2
      ViewTabTrayGraphics.DrawLine(HamburgerPen, New Point(StartXPos, CurrentYPos), New Point(EndXPos, CurrentYPos))
      CurrentYPos = CurrentYPos + 4
    Next

    HamburgerPen.Dispose()
  End Sub

  Private Sub DrawMouseOver(ViewTabTrayGraphics As Graphics)
    ViewTabTrayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
    Using ItemContourGraphicsPath As Drawing2D.GraphicsPath = GetContourPath()
      Using SolidBrush As New SolidBrush(Color.FromArgb(128, 78, 78, 78))
        ViewTabTrayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ViewTabTrayGraphics.FillPath(SolidBrush, ItemContourGraphicsPath)
      End Using
    End Using
  End Sub

  Public Function HitTest(MousePosition As Point) As Boolean
    Return DisplayedArea.Contains(MousePosition)
  End Function

  ''' <summary>
  ''' Rebuilds the tab part of the menu. Every item after index 1 (the old separator and tab
  ''' entries) is removed, then a separator and one entry per tab are added in Tabs order. With no
  ''' tabs, only the two commands remain and no separator is added.
  ''' </summary>
  Public Sub InitialiseContextMenu()
    If ContextMenu.Items.Count > 2 Then
      For index As Integer = ContextMenu.Items.Count - 1 To 2 Step -1
        ContextMenu.Items.Remove(ContextMenu.Items(index))
      Next
    End If
    If ParentViewTabTray.Tabs.Count = 0 Then Exit Sub
    ContextMenu.Items.Add(New ToolStripSeparator)
    For Each ViewTab In ParentViewTabTray.Tabs
      Dim CurrentToolStripMenuItem As New ToolStripMenuItem(ViewTab.DisplayedLabel)
      Dim CurrentViewTab As VeltaNoViewTab = ViewTab
      AddHandler CurrentToolStripMenuItem.Click, AddressOf _ContextMenu_Click
      ContextMenu.Items.Add(CurrentToolStripMenuItem)
    Next
  End Sub

  ''' <summary>
  ''' Handles both the fixed commands and the per-tab entries; senders that are not menu items are
  ''' ignored.
  ''' </summary>
  Private Sub _ContextMenu_Click(sender As Object, e As EventArgs)
    Dim SelectedMenuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
    If SelectedMenuItem IsNot Nothing Then
      Select Case SelectedMenuItem.Name
        Case cstCloseAllMenuName
          ' The session's SuspendRefresh flag is raised for the length of the bulk close and
          ' cleared afterwards.
          VeltaNoGlobalStuff.Session.SuspendRefresh = True
          ParentViewTabTray.CloseAllTabs()
          VeltaNoGlobalStuff.Session.SuspendRefresh = False
        Case cstCloseAllButActiveMenuName
          VeltaNoGlobalStuff.Session.SuspendRefresh = True
          ParentViewTabTray.CloseAllTabsExceptActiveOne()
          VeltaNoGlobalStuff.Session.SuspendRefresh = False
        Case Else
          ' Matches a tab by its label text. Exit Sub stops at the first match, so when labels are
          ' duplicated the first tab in Tabs order is moved to the front and activated.
          For Each ViewTab As VeltaNoViewTab In ParentViewTabTray.Tabs
            If Not ViewTab.DisplayedLabel = SelectedMenuItem.Text Then Continue For
            ParentViewTabTray.MoveTabToFirstPosition(ViewTab)
            ViewTab.Activate()
            Exit Sub
          Next
      End Select

    End If
  End Sub


End Class

''' <summary>
''' Arrow button at one end of the tab row. It is drawn only when tabs overflow on its side, and it
''' scrolls the tray while the mouse stays over it.
''' </summary>
Public Class VeltaNoViewTabTrayScrollButton

  Public Enum Orientations
    Left
    Right
  End Enum

  Private ReadOnly _ParentViewTabTray As VeltaNoViewTabTray
  Private ReadOnly _Orientation As Orientations
  ''' <summary>
  ''' Width, Height and Y are filled in once, while the rectangle is still empty. X is recalculated
  ''' on every read.
  ''' </summary>
  Private _CachedDisplayedArea As Rectangle

  Public Sub New(ParentViewTabTray As VeltaNoViewTabTray, Orientation As Orientations)
    If ParentViewTabTray Is Nothing Then
      Exit Sub
    Else
      _ParentViewTabTray = ParentViewTabTray
      _Orientation = Orientation
      ' This interval applies only until the first hover, because InitialiseScrollTimer sets 10 ms
      ' before each start.
      ScrollTimer.Interval = 200
    End If
  End Sub

  Private ReadOnly Property ParentViewTabTray As VeltaNoViewTabTray
    Get
      Return _ParentViewTabTray
    End Get
  End Property

  Public ReadOnly Property Orientation As Orientations
    Get
      Return _Orientation
    End Get
  End Property

  Private ReadOnly Property DisplayedArea As Rectangle
    Get
      If _CachedDisplayedArea.IsEmpty Then
        ' The width scales with the Windows text scaling ratio and is converted to Integer on
        ' assignment.
        _CachedDisplayedArea = New Rectangle With {.Width = 18 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio,
                                                  .Height = ParentViewTabTray.TabsHeightValue,
                                                  .Y = ParentViewTabTray.TabsTopValue}
      End If
      If Orientation = Orientations.Right Then
        ' Sits just left of the menu icon with a scaled 5-pixel gap. For example, at scale 1 in a
        ' 400-wide tray: X = 400 - 18 - 18 - 5 = 359.
        _CachedDisplayedArea.X = ParentViewTabTray.Width - _CachedDisplayedArea.Width - ParentViewTabTray.MenuIcon.DisplayedArea.Width - CInt(5 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio)
      Else
        _CachedDisplayedArea.X = 5 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio
      End If
      Return _CachedDisplayedArea
    End Get
  End Property

  ''' <summary>
  ''' Shared by every scroll button and created together on first use. Each read then returns the
  ''' pen for the current DarkMode value.
  ''' </summary>
  Private Shared _StandardContourPen As Pen = Nothing
  Private Shared _DarkModeContourPen As Pen = Nothing
  Private ReadOnly Property ContourPen As Pen
    Get
      If _StandardContourPen Is Nothing OrElse _DarkModeContourPen Is Nothing Then
        Using SolidBrush As New SolidBrush(Color.FromArgb(255, 78, 78, 78))
          _StandardContourPen = New Pen(SolidBrush, 2)
        End Using
        Using SolidBrush As New SolidBrush(Color.FromArgb(255, 230, 230, 230))
          _DarkModeContourPen = New Pen(SolidBrush, 2)
        End Using
      End If
      Select Case VeltaNoGlobalStuff.Session.DarkMode
        Case True
          Return _DarkModeContourPen
        Case Else
          Return _StandardContourPen
      End Select
    End Get
  End Property

  Private Shared _StandardArrowPen As Pen = Nothing
  Private Shared _DarkModeArrowPen As Pen = Nothing
  Private ReadOnly Property ArrowPen As Pen
    Get
      If _StandardArrowPen Is Nothing OrElse _DarkModeArrowPen Is Nothing Then
        Using SolidBrush As New SolidBrush(Color.FromArgb(255, 78, 78, 78))
          _StandardArrowPen = New Pen(SolidBrush, 3)
          _StandardArrowPen.StartCap = Drawing2D.LineCap.Round
          _StandardArrowPen.EndCap = Drawing2D.LineCap.Round
        End Using
        Using SolidBrush As New SolidBrush(Color.FromArgb(255, 230, 230, 230))
          _DarkModeArrowPen = New Pen(SolidBrush, 3)
          _DarkModeArrowPen.StartCap = Drawing2D.LineCap.Round
          _DarkModeArrowPen.EndCap = Drawing2D.LineCap.Round
        End Using
      End If
      Select Case VeltaNoGlobalStuff.Session.DarkMode
        Case True
          Return _DarkModeArrowPen
        Case Else
          Return _StandardArrowPen
      End Select
    End Get
  End Property

  Private Shared _StandardMouseOverBrush As SolidBrush = Nothing
  Private Shared _DarkModeMouseOverBrush As SolidBrush = Nothing
  ''' <summary>
  ''' The alpha of 50 makes the hover fill a faint tint over the tray background rather than an
  ''' opaque block.
  ''' </summary>
  Private ReadOnly Property MouseOverBrush As SolidBrush
    Get
      If _StandardMouseOverBrush Is Nothing OrElse _DarkModeMouseOverBrush Is Nothing Then
        _StandardMouseOverBrush = New SolidBrush(Color.FromArgb(50, 78, 78, 78))
        _DarkModeMouseOverBrush = New SolidBrush(Color.FromArgb(50, 230, 230, 230))
      End If
      Select Case VeltaNoGlobalStuff.Session.DarkMode
        Case True
          Return _DarkModeMouseOverBrush
        Case Else
          Return _StandardMouseOverBrush
      End Select
    End Get
  End Property

  Private _MouseOver As Boolean = False
  Public Property MouseOver As Boolean
    Get
      Return _MouseOver
    End Get
    Set(value As Boolean)
      ' Starting a hover starts the scroll timer and ending it stops the timer, so scrolling lasts
      ' exactly as long as the pointer is over the button.
      If value = MouseOver Then Exit Property
      _MouseOver = value
      ParentViewTabTray.Invalidate()
      If MouseOver = True Then
        InitialiseScrollTimer()
      Else
        ResetScrollTimer()
      End If
      ParentViewTabTray.Invalidate()
    End Set
  End Property

  ''' <summary>
  ''' Left shows once the tray has scrolled (ItemsTrayDelta below zero). Right shows while the
  ''' shifted tab strip still reaches past the tray's width. When hidden, the getter also clears
  ''' MouseOver, which stops the timer.
  ''' </summary>
  Private ReadOnly Property Displayed As Boolean
    Get
      If ParentViewTabTray.Tabs.Count = 0 Then
        Return False
      Else
        Select Case Orientation
          Case Orientations.Left
            If ParentViewTabTray.ItemsTrayDelta < 0 Then
              Return True
            Else
              MouseOver = False
              Return False
            End If
          Case Else
            ' Example: tabs 600 wide, delta -100, tray 400 wide gives 500 > 400, so Right shows;
            ' Left shows too because the delta is negative.
            If ParentViewTabTray.ItemsTrayDisplayArea.Width + ParentViewTabTray.ItemsTrayDelta > ParentViewTabTray.Width Then
              Return True
            Else
              MouseOver = False
              Return False
            End If
        End Select
      End If
    End Get
  End Property

  Private WithEvents _ScrollTimer As New Timer
  Private ReadOnly Property ScrollTimer As Timer
    Get
      Return _ScrollTimer
    End Get
  End Property

  ''' <summary>
  ''' The left button's hit area is stretched 5 pixels leftwards. At scale 1, X = 5 becomes X = 0
  ''' and the width becomes 23, so the gap at the tray's left edge also counts as the button.
  ''' </summary>
  Private ReadOnly Property ActiveDisplayedArea As Rectangle
    Get
      Dim ReturnRect As New Rectangle(DisplayedArea.Location, DisplayedArea.Size)
      Select Case Orientation
        Case Orientations.Left
          ReturnRect.X = ReturnRect.X - 5
          ReturnRect.Width = ReturnRect.Width + 5
      End Select
      Return ReturnRect
    End Get
  End Property

  ''' <summary>
  ''' The rectangle is first cleared with the tray colour so that tabs scrolled underneath do not
  ''' show through. The hover tint, a rounded outline of radius 3 and the arrow are then drawn on
  ''' top.
  ''' </summary>
  Public Sub Draw(RibbonGraphics As Graphics)
    If Displayed = False Then Exit Sub
    DrawBackGround(RibbonGraphics)
    Using ItemContourGraphicsPath As Drawing2D.GraphicsPath = VeltaNoCommonControlTools.GetRoundedRectangleGraphicsPath(DisplayedArea, 3)
      If MouseOver = True Then
        RibbonGraphics.FillPath(MouseOverBrush, ItemContourGraphicsPath)
      End If
      RibbonGraphics.DrawPath(ContourPen, ItemContourGraphicsPath)
    End Using
    DrawArrow(RibbonGraphics)
  End Sub

  ''' <summary>
  ''' Chevron whose tip sits 6 scaled pixels in from the outer side at mid-height, with arms 5
  ''' pixels back and 3 pixels from the top and bottom. For a left button at X = 5, Y = 0, height 24
  ''' at scale 1: tip (11,12), ends (16,3) and (16,21).
  ''' </summary>
  Private Sub DrawArrow(RibbonGraphics As Graphics)
    Dim ArrowHeadPoint As Point
    Dim StartingupperPoint As Point
    Dim StartingLowerPoint As Point

    Select Case Orientation
      Case Orientations.Left
        ArrowHeadPoint = New Point(DisplayedArea.X + CInt(6 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio), CInt(DisplayedArea.Height / 2) + DisplayedArea.Y)
        StartingupperPoint = New Point(ArrowHeadPoint.X + CInt(5 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio), DisplayedArea.Top + CInt(3 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio))
        StartingLowerPoint = New Point(StartingupperPoint.X, DisplayedArea.Bottom - CInt(3 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio))
      Case Else
        ArrowHeadPoint = New Point(DisplayedArea.Right - CInt(6 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio), CInt(DisplayedArea.Height / 2) + DisplayedArea.Y)
        StartingupperPoint = New Point(ArrowHeadPoint.X - CInt(5 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio), DisplayedArea.Top + CInt(3 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio))
        StartingLowerPoint = New Point(StartingupperPoint.X, DisplayedArea.Bottom - CInt(3 * VeltaNoCommonControlTools.GetWindowsTextScalingRatio))
    End Select

    RibbonGraphics.DrawLine(ArrowPen, StartingupperPoint, ArrowHeadPoint)
    RibbonGraphics.DrawLine(ArrowPen, StartingLowerPoint, ArrowHeadPoint)
  End Sub

  Private Sub DrawBackGround(RibbonGraphics As Graphics)
    Using SolidBrush As New SolidBrush(ParentViewTabTray.BackColor)
      RibbonGraphics.FillRectangle(SolidBrush, DisplayedArea)
    End Using
  End Sub

  Public Function HitTest(MousePosition As Point) As Boolean
    If ActiveDisplayedArea.Contains(MousePosition) Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' A hidden button reports False without hit-testing, because Displayed has already cleared its
  ''' hover state. Otherwise the result is the new MouseOver value.
  ''' </summary>
  Public Function SetMouseOver(MousePosition As Point) As Boolean
    If Displayed = False Then Return False
    If HitTest(MousePosition) Then
      MouseOver = True
    Else
      MouseOver = False
    End If
    Return MouseOver
  End Function

  Private Sub InitialiseScrollTimer()
    ' Scrolling runs at roughly 10 pixels per 10 ms while the button is hovered.
    ScrollTimer.Interval = 10
    ScrollTimer.Start()
  End Sub

  Public Sub ResetScrollTimer()
    ScrollTimer.Stop()
  End Sub

  ''' <summary>
  ''' The owner must call this itself; nothing else in the class disposes the timer.
  ''' </summary>
  Public Sub DisposeScrollTimer()
    If _ScrollTimer IsNot Nothing Then _ScrollTimer.Dispose()
  End Sub

  ''' <summary>
  ''' Each tick first checks whether scrolling should end: the button is hidden, no longer hovered,
  ''' or there are no tabs. Any of these stops the timer for good until the next hover.
  ''' </summary>
  Private Sub _ScrollTimer_Tick(sender As Object, e As EventArgs) Handles _ScrollTimer.Tick
    Dim Break As Boolean = False
    Select Case True
      Case Displayed = False
        Break = True
      Case MouseOver = False
        Break = True
      Case ParentViewTabTray.Tabs.Count = 0
        Break = True
    End Select
    If Break = True Then
      ScrollTimer.Stop()
      Exit Sub
    End If
    ' Stopping before the delta change and starting after it makes each step wait a full interval
    ' after the tray has updated.
    ScrollTimer.Stop()
    Select Case Orientation
      Case Orientations.Left
        ' The left button raises the delta towards zero. Once the delta is no longer negative,
        ' Displayed becomes False and the next tick stops the timer. The right button lowers the
        ' delta until the strip no longer overflows the tray.
        ParentViewTabTray.ItemsTrayDelta += 10
      Case Else
        ParentViewTabTray.ItemsTrayDelta -= 10
    End Select
    ScrollTimer.Start()
  End Sub

End Class
