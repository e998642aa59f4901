' Shows the open views as a horizontal strip of tabs docked at the top of its parent tray, with a
' menu icon and two scroll buttons drawn over the strip. Each paint syncs the background color
' with the session's dark mode, then Draw drops tabs whose source object no longer resolves,
' paints the inactive tabs, then the active one, the bottom line, the menu icon and the scroll
' buttons. Mouse handlers keep hover state through HitTest and pass presses to the hovered tab.
' While the mouse is captured they feed positions to ViewTabMovingPosition, which completes a tab
' move on mouse up. Two stacks keep a back/forward history of activated tabs, and theme brushes
' and pens are chosen by Session.DarkMode each time they are read.
Imports ElviNo

Public Class VeltaNoViewTabTray
    Inherits PictureBox
    Implements ElviNo.VeltaNoInterfaces.IVeltaNoScrollableControl

#Region "Initialisations"
    ''' <summary>
    ''' Instance field initializers such as the menu icon, scroll buttons and moving-position
    ''' tracker run before this body. SetHeight runs before anything reads TabsHeightValue, because
    ''' that property caches Height minus 15 on its first read. The tray then adds itself to the
    ''' parent's controls, so constructing it is enough to show it.
    ''' </summary>
    Public Sub New(ByVal ParentTray As VeltaNoViewTray)
        'Sets tray height
        SetHeight()
        ' Uses the first family of the session's private font collection at size 11, the same
        ' family and size as the bold FontTabSelected.
        Font = New Font(VeltaNoGlobalStuff.Session.PrivateFonts.Families(0), 11)
        Me.BackColor = Color.FromArgb(255, 245, 245, 245)
        Me.Dock = DockStyle.Top
        _ParentTray = ParentTray
        ParentTray.Controls.Add(Me)
    End Sub
#End Region

#Region "Properties"
    Private _ParentTray As VeltaNoViewTray
    Public ReadOnly Property ParentTray() As VeltaNoViewTray
        Get
            Return _ParentTray
        End Get
    End Property

    ''' <summary>
    ''' The list order is the drawing order and the left-to-right layout order used by
    ''' ItemsTrayDisplayArea; HitTest scans it from the end.
    ''' </summary>
    Private _Tabs As New List(Of VeltaNoViewTab)
    Public ReadOnly Property Tabs() As List(Of VeltaNoViewTab)
        Get
            Return _Tabs
        End Get
    End Property

    ''' <summary>
    ''' Gap in pixels added after every tab's width when the total strip width is computed.
    ''' </summary>
    Private _TabOffSet As Integer = 10
    Public ReadOnly Property TabOffSet() As Integer
        Get
            Return _TabOffSet
        End Get
    End Property

    ''' <summary>
    ''' Shared, so all trays use one pair of font brushes; both are rebuilt if either is missing.
    ''' </summary>
    Private Shared _StandardFontBrush As SolidBrush
    Private Shared _DarkModeFontBrush As SolidBrush
    Public ReadOnly Property FontBrush() As SolidBrush
        Get
            If _StandardFontBrush Is Nothing OrElse _DarkModeFontBrush Is Nothing Then
                _StandardFontBrush = New SolidBrush(Color.Black)
                _DarkModeFontBrush = New SolidBrush(Color.FromArgb(255, 220, 220, 220))
            End If
            ' The theme is checked on every read, so switching DarkMode takes effect on the next
            ' paint without rebuilding anything.
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case True
                    Return _DarkModeFontBrush
                Case Else
                    Return _StandardFontBrush
            End Select
        End Get
    End Property

    Private _StandardContourPen As Pen = Nothing
    Private _DarkModeContourPen As Pen = Nothing
    Public ReadOnly Property ContourPen() As Pen
        Get
            ' Both one-pixel contour pens are built together the first time either is needed:
            ' mid-gray for the standard theme, light gray for dark mode.
            If _StandardContourPen Is Nothing OrElse _DarkModeContourPen Is Nothing Then
                Using StandardSolidBrush As New SolidBrush(Color.FromArgb(255, 120, 120, 120))
                    _StandardContourPen = New Pen(StandardSolidBrush, 1)
                End Using
                Using StandardSolidBrush2 As New SolidBrush(Color.FromArgb(255, 220, 220, 220))
                    _DarkModeContourPen = New Pen(StandardSolidBrush2, 1)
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

    Private _ActiveTab As VeltaNoViewTab
    Public Property ActiveTab() As VeltaNoViewTab
        Get
            ' When no tab has been set, the first tab in Tabs is adopted and cached; with Tabs
            ' empty the getter returns Nothing.
            If _ActiveTab Is Nothing Then
                If Tabs.Count > 0 Then
                    _ActiveTab = Tabs.Item(0)
                End If
            End If
            Return _ActiveTab
        End Get
        Set(value As VeltaNoViewTab)
            ' Only a real change sends the old view back in z-order, but the new view is brought
            ' to the front even when the same tab is assigned again, so re-assigning restores its
            ' view on top.
            If Not (_ActiveTab Is value) Then
                If Not (_ActiveTab Is Nothing) Then
                    If Not (_ActiveTab.View Is Nothing) Then
                        _ActiveTab.View.SendToBack()
                    End If
                End If
                _ActiveTab = value
            End If

            If Not (_ActiveTab Is Nothing) Then
                If Not (_ActiveTab.View Is Nothing) Then
                    _ActiveTab.View.BringToFront()
                End If
            End If

            ' SkipRootSelection is a one-shot switch: it is cleared at the end of every
            ' assignment, so a caller must set it right before assigning to suppress a single root
            ' selection. ViewBeingActivated stays true only while the selection below runs.
            If Not (_ActiveTab Is Nothing) AndAlso (VeltaNoViewTab.SkipRootSelection = False) Then
                VeltaNoForm.ViewBeingActivated = True

                'Selects root node (only if reactivating the same tab)

                Select Case True
                    ' The graphical root item is selected only when it exists and the graphical
                    ' display is shown; in every other case the tree view's root row is selected.
                    Case (Not _ActiveTab.View.GraphicalDisplay.RootGraphicalEditorItem Is Nothing AndAlso _ActiveTab.View.GraphicalDisplayShown)
                        _ActiveTab.View.GraphicalDisplay.RootGraphicalEditorItem.Selected = True
                    Case Else
                        _ActiveTab.View.TreeView.RootRow.Selected = True
                End Select
                VeltaNoForm.ViewBeingActivated = False
            End If
            Invalidate()

            VeltaNoViewTab.SkipRootSelection = False
        End Set
    End Property

    ''' <summary>
    ''' Builds the strip's extent from the scroll offset and the sum of tab widths, each followed by
    ''' TabOffSet. Example: tabs 100, 120 and 80 wide give a width of 300 plus 3 × 10 = 330,
    ''' starting at X = ItemsTrayDelta. Any exception is swallowed and returns whatever was filled
    ''' in so far.
    ''' </summary>
    Public ReadOnly Property ItemsTrayDisplayArea() As Rectangle
        Get
            Dim FunctionReturn As New Rectangle

            Try
                'Initializes return graphics path
                FunctionReturn.X = ItemsTrayDelta
                FunctionReturn.Y = 0

                'Scans through all views that make up the items tray
                For Each ViewTab As VeltaNoViewTab In Tabs
                    FunctionReturn.Width += ViewTab.Width(False) + TabOffSet
                Next ViewTab
                'Sets height of item tray
                FunctionReturn.Height = Height
            Catch generatedExceptionName As Exception
            End Try

            Return (FunctionReturn)
        End Get
    End Property

    Private _ItemsTrayDelta As Integer
    ''' <summary>
    ''' Horizontal scroll offset of the strip, zero or negative.
    ''' </summary>
    Public Property ItemsTrayDelta() As Integer
        Get
            Return _ItemsTrayDelta
        End Get
        Set(ByVal value As Integer)
            ' When every tab fits in the control, the offset is pinned to zero without a repaint.
            If ItemsTrayDisplayArea.Width <= Me.Width Then
                _ItemsTrayDelta = 0
                Return
            End If

            If _ItemsTrayDelta <> value Then
                _ItemsTrayDelta = value
                Select Case True
                    ' Left equals the offset itself, so any positive value is reset to 0 and the
                    ' first tab never moves right of the control's left edge.
                    Case (ItemsTrayDelta > 0)
                        'Limits delta to the left
                        If ItemsTrayDisplayArea.Left > 0 Then
                            _ItemsTrayDelta = 0
                        End If
                    Case (ItemsTrayDelta < 0)
                        'Limits delta to the right
                        If ItemsTrayDisplayArea.Right <= MenuIcon.DisplayedArea.Left Then
                            _ItemsTrayDelta = MenuIcon.DisplayedArea.Left - ItemsTrayDisplayArea.Width
                        End If
                End Select
                Invalidate()
            End If
        End Set
    End Property

    Private _FontTabSelected As Font = Nothing
    Public ReadOnly Property FontTabSelected() As Font
        Get
            ' Created on first use and disposed in the Disposed handler.
            If _FontTabSelected Is Nothing Then
                _FontTabSelected = New Font(VeltaNoGlobalStuff.Session.PrivateFonts.Families(0), 11, FontStyle.Bold)
            End If
            Return _FontTabSelected
        End Get
    End Property

    ''' <summary>
    ''' Unlike the lazily built brushes and pens above, these close-button resources are created
    ''' with each tray and disposed in the Disposed handler.
    ''' </summary>
    Private _StandardCloseButtonFillBrush As New SolidBrush(Color.FromArgb(255, 90, 90, 90))
    Private _DarkModeCloseButtonFillBrush As New SolidBrush(Color.FromArgb(255, 220, 220, 220))
    Public ReadOnly Property CloseButtonFillBrush() As SolidBrush
        Get
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case True
                    Return _DarkModeCloseButtonFillBrush
                Case Else
                    Return _StandardCloseButtonFillBrush
            End Select
        End Get
    End Property

    Private _StandardTabMouseOverCloseXPen As New Pen(Color.White)
    Private _DarkModeTabMouseOverCloseXPen As New Pen(Color.FromArgb(255, 78, 78, 78))
    Public ReadOnly Property TabMouseOverCloseXPen() As Pen
        Get
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case True
                    Return _DarkModeTabMouseOverCloseXPen
                Case Else
                    Return _StandardTabMouseOverCloseXPen
            End Select
        End Get
    End Property

    Private _StandardTabCloseXPen As New Pen(Color.Black)
    Private _DarkModeTabCloseXPen As New Pen(Color.FromArgb(255, 230, 230, 230))
    Public ReadOnly Property TabCloseXPen() As Pen
        Get
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case True
                    Return _DarkModeTabCloseXPen
                Case Else
                    Return _StandardTabCloseXPen
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The bottom line of the strip is drawn at TabsTopValue + TabsHeightValue.
    ''' </summary>
    Private _TabsTopValue As Integer = 10
    Public ReadOnly Property TabsTopValue() As Integer
        Get
            Return _TabsTopValue
        End Get
    End Property

    Private _TabsHeightValue As Integer = -1
    Public ReadOnly Property TabsHeightValue() As Integer
        Get

            ' -1 marks "not yet computed". With the default height of 35 this caches 20, so the
            ' bottom line sits at y = 30; later height changes are not picked up.
            If _TabsHeightValue < 0 Then
                _TabsHeightValue = Me.Height - 15
            End If
            Return _TabsHeightValue
        End Get
    End Property

    Private _SuspendDraw As Boolean = False
    Public Property SuspendDraw() As Boolean
        Get
            Return _SuspendDraw
        End Get
        Set(ByVal value As Boolean)
            ' Repaints only when the value actually changes.
            If Not (value = _SuspendDraw) Then
                _SuspendDraw = value
                Me.Invalidate()
            End If
        End Set
    End Property

    Private _MouseOverTab As VeltaNoViewTab = Nothing
    Public Property MouseOverTab() As VeltaNoViewTab
        Get
            Return _MouseOverTab
        End Get
        Set(ByVal value As VeltaNoViewTab)
            ' Comparing references avoids a repaint on every mouse move over the same tab.
            If (value Is _MouseOverTab) Then
                Return
            End If
            _MouseOverTab = value
            Me.Invalidate()
        End Set
    End Property

    Private _StandardMovingViewTabPen As Pen = Nothing
    Private _DarkModeMovingViewTabPen As Pen = Nothing
    Public ReadOnly Property MovingViewTabPen() As Pen
        Get
            ' Three-pixel pens with rounded ends, built together the first time either is needed.
            If _StandardMovingViewTabPen Is Nothing OrElse _DarkModeMovingViewTabPen Is Nothing Then
                _StandardMovingViewTabPen = New Pen(Color.FromArgb(255, 50, 50, 50), 3)
                _StandardMovingViewTabPen.EndCap = Drawing2D.LineCap.Round
                _StandardMovingViewTabPen.StartCap = Drawing2D.LineCap.Round

                _DarkModeMovingViewTabPen = New Pen(Color.FromArgb(255, 200, 200, 200), 3)
                _DarkModeMovingViewTabPen.EndCap = Drawing2D.LineCap.Round
                _DarkModeMovingViewTabPen.StartCap = Drawing2D.LineCap.Round
            End If
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case True
                    Return _DarkModeMovingViewTabPen
                Case Else
                    Return _StandardMovingViewTabPen
            End Select
        End Get
    End Property

    Private _ViewTabTrayCaptured As Boolean = False
    Private Property ViewTabTrayCaptured() As Boolean
        Get
            Return _ViewTabTrayCaptured
        End Get
        Set(ByVal value As Boolean)
            ' Set to true by ProcessMouseMoveWithCapture together with MouseOverPosition.
            _ViewTabTrayCaptured = value
        End Set
    End Property

    Private _MouseOverPosition As Point
    Private Property MouseOverPosition() As Point
        Get
            Return _MouseOverPosition
        End Get
        Set(ByVal value As Point)
            _MouseOverPosition = value
        End Set
    End Property

    ''' <summary>
    ''' Tracks where a dragged tab would be dropped. It is reset on mouse down and mouse leave, fed
    ''' on captured moves, drawn after each paint and executed on mouse up.
    ''' </summary>
    Private _ViewTabMovingPosition As New VeltaNoViewTabMovingPosition(Me)
    Public ReadOnly Property ViewTabMovingPosition() As VeltaNoViewTabMovingPosition
        Get
            Return _ViewTabMovingPosition
        End Get
    End Property

    Private _MenuIcon As New VeltaNoViewTabTrayMenuIcon(Me)
    Public ReadOnly Property MenuIcon() As VeltaNoViewTabTrayMenuIcon
        Get
            Return _MenuIcon
        End Get
    End Property

    ''' <summary>
    ''' Back history: the top entry is normally the active tab, which is why GetPreviousTab needs at
    ''' least two entries.
    ''' </summary>
    Private _PreviousActivatedTabs As New Stack(Of VeltaNoViewTab)
    Private ReadOnly Property PreviousActivatedTabs() As Stack(Of VeltaNoViewTab)
        Get
            Return _PreviousActivatedTabs
        End Get
    End Property

    ''' <summary>
    ''' Forward history: filled by GetPreviousTab and consumed by ActivateNextTab.
    ''' </summary>
    Private _NextActivatedTabs As New Stack(Of VeltaNoViewTab)
    Private ReadOnly Property NextActivatedTabs() As Stack(Of VeltaNoViewTab)
        Get
            Return _NextActivatedTabs
        End Get
    End Property

    ''' <summary>
    ''' True only during ActivateNextTab's call to Activate. While it is set, GetPreviousTab clears
    ''' the forward stack instead of pushing onto it.
    ''' </summary>
    Private _TabActivatedFromShowPreviousTabFunction As Boolean
    Private Property TabActivatedFromShowPreviousTabFunction() As Boolean
        Get
            Return _TabActivatedFromShowPreviousTabFunction
        End Get
        Set(ByVal value As Boolean)
            _TabActivatedFromShowPreviousTabFunction = value
        End Set
    End Property

    ''' <summary>
    ''' An exception reports the stack as not empty.
    ''' </summary>
    Public ReadOnly Property PreviousActivatedTabsIsEmpty() As Boolean
        Get
            Try
                'returns whether previous tab stack is empty
                If PreviousActivatedTabs.Count = 0 Then
                    Return True
                End If
                Return False
            Catch generatedExceptionName As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property NextActivatedTabsIsEmpty() As Boolean
        Get
            Try
                'returns whether next tab stack is empty 

                If NextActivatedTabs.Count = 0 Then
                    Return True
                End If
                Return False
            Catch generatedExceptionName As Exception
                Return False
            End Try
        End Get
    End Property

    Private _PreviouslyDisplayedTab As VeltaNoViewTab = Nothing
    Public Property PreviouslyDisplayedTab() As VeltaNoViewTab
        Get
            Return _PreviouslyDisplayedTab
        End Get
        Set(ByVal value As VeltaNoViewTab)
            _PreviouslyDisplayedTab = value
        End Set
    End Property

    Private _StandardBackGroundColor As Color
    Private _DarkModeBackGroundColor As Color
    Private ReadOnly Property BackGroundColor() As Color
        Get
            ' A default Color is IsEmpty, so the first read fills both theme colors.
            If (_StandardBackGroundColor.IsEmpty) OrElse (_DarkModeBackGroundColor.IsEmpty) Then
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
    ''' Both scroll buttons are tested before tabs in HitTest and the mouse handlers, so they take
    ''' priority wherever they overlap a tab.
    ''' </summary>
    Private _LeftScrollButton As New VeltaNoViewTabTrayScrollButton(Me, VeltaNoViewTabTrayScrollButton.Orientations.Left)
    Private ReadOnly Property LeftScrollButton() As VeltaNoViewTabTrayScrollButton
        Get
            Return _LeftScrollButton
        End Get
    End Property
    Private _RightScrollButton As New VeltaNoViewTabTrayScrollButton(Me, VeltaNoViewTabTrayScrollButton.Orientations.Right)
    Private ReadOnly Property RightScrollButton() As VeltaNoViewTabTrayScrollButton
        Get
            Return _RightScrollButton
        End Get
    End Property

    Private _ReferenceTextHeight As Integer = -1
    Public ReadOnly Property ReferenceTextHeight() As Integer
        Get
            ' Measures "TEST" in Arial 9 once and caches the height; SetHeight uses it as the
            ' minimum tray height.
            If _ReferenceTextHeight < 0 Then
                Dim ReferenceFont As New Font("Arial", 9)
                Dim MeasuredSize As Size = ElviNo.VeltaNoCommonControlTools.MeasureText("TEST", ReferenceFont)
                _ReferenceTextHeight = MeasuredSize.Height
            End If
            Return _ReferenceTextHeight
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Passed to a tab's SubHitTest so it can tell a press from a hover.
    ''' </summary>
    Enum MouseActions
        MouseDown
        MouseMove
    End Enum

    Private Sub Draw(ByVal ViewTrayGraphics As Graphics)
        'First of all makes sure there are tabs that do not correspond to deleted objects
        'If such tabs found, they get deleted (the tab only of course)
        Dim HasDeletedViews As Boolean
        ' Scans from the last tab down. The first tab with a view whose root source object no
        ' longer refreshes to an object is removed, and the scan restarts from scratch because the
        ' list may have changed. It repeats until a full pass removes nothing; tabs without a view
        ' are kept.
        Do
            HasDeletedViews = False
            For IndexLoop As Integer = Tabs.Count - 1 To 0 Step -1
                Dim TabToTest As VeltaNoViewTab = Tabs.Item(IndexLoop)
                Dim ObjectToTest As ElviNo.VeltaNoObject = Nothing
                Select Case True
                    Case TabToTest.View Is Nothing
                    Case Else
                        ObjectToTest = TabToTest.View.TreeView.RootRow.SourceVeltaNoObject.RefreshObject
                End Select
                If ObjectToTest Is Nothing AndAlso (Not TabToTest.View Is Nothing) Then
                    TabToTest.Remove(True)
                    HasDeletedViews = True
                    Exit For
                End If
            Next
        Loop Until (HasDeletedViews = False)


        'Draws all tabs
        ViewTrayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' Inactive tabs are painted first so the active tab, painted later, lies over them.
        For Each Tab As VeltaNoViewTab In Tabs
            If Tab.IsActiveTab = False Then
                Tab.Draw(ViewTrayGraphics)
            End If
        Next Tab

        'Refreshes active tab

        'Makes sure the active tab's root row source VeltaNoobject 
        'still exists in the source object 
        If Not (ActiveTab Is Nothing) AndAlso Not (ActiveTab.View Is Nothing) Then
            ' The active tab is dropped if its root row or source object is gone or no longer
            ' refreshes. Assigning Nothing goes through the setter, so the next read of ActiveTab
            ' falls back to the first tab in Tabs.
            Select Case True
                Case (ActiveTab.View.TreeView.RootRow Is Nothing)
                    ActiveTab = Nothing
                Case (ActiveTab.View.TreeView.RootRow.SourceVeltaNoObject Is Nothing)
                    ActiveTab = Nothing
                Case Else
                    Dim VerifySourceObject As ElviNo.VeltaNoObject = ActiveTab.View.TreeView.RootRow.SourceVeltaNoObject.RefreshObject
                    If VerifySourceObject Is Nothing Then
                        ActiveTab = Nothing
                    End If
            End Select
        End If
        If Not (ActiveTab Is Nothing) AndAlso Not (ActiveTab.View Is Nothing) Then
            'Refreshes root row if needed
            If ActiveTab.View.TreeView.RootRow.SourceVeltaNoObject.IsValid(False, False) = False Then
                ActiveTab.View.TreeView.RootRow.Refresh(False)
            End If
            If ActiveTab.View.TreeView.RootRow.SourceVeltaNoObject.IsValid(False, False) = True Then
                ActiveTab.Draw(ViewTrayGraphics)
            End If

        End If

        'Draws a line at the bottom of the items tray
        Dim LineYCoordinate As Integer = TabsTopValue + TabsHeightValue
        Dim LineStartPoint As New Point(0, LineYCoordinate)
        Dim LineEndPoint As New Point(Me.Width, LineYCoordinate)
        ' Spans the full control width just under the tabs.
        ViewTrayGraphics.DrawLine(ContourPen, LineStartPoint, LineEndPoint)

        'Draws the menu icon
        MenuIcon.Draw(ViewTrayGraphics)

        'Draws scroll buttons
        LeftScrollButton.Draw(ViewTrayGraphics)
        RightScrollButton.Draw(ViewTrayGraphics)
    End Sub

    ''' <summary>
    ''' Returns Nothing over a scroll button. Without capture it first clears all hover flags, which
    ''' also sets MouseOverTab to Nothing. Tabs are tested from the last index down, so a later tab
    ''' wins where tabs overlap.
    ''' </summary>
    Public Function HitTest(ByVal MousePosition As Point) As VeltaNoViewTab
        'Returns view tab at given position
        If LeftScrollButton.HitTest(MousePosition) Then
            Return Nothing
        End If
        If RightScrollButton.HitTest(MousePosition) Then
            Return Nothing
        End If

        If Me.Capture = False Then
            'Clears all mouse overs
            ClearMouseOvers()
        End If

        'Scans through all views that make up the items tray
        For IndexL As Integer = Tabs.Count - 1 To 0 Step -1
            Dim Tab As VeltaNoViewTab = Tabs.Item(IndexL)
            If Tab.HitTest(MousePosition) = True Then
                'The mouse IS over the view
                Return (Tab)
            End If

        Next IndexL

        'No view tab at these coordinates
        Return Nothing
    End Function

    ''' <summary>
    ''' Clearing MouseOverTab goes through its setter, which repaints only if a tab was hovered.
    ''' </summary>
    Private Sub ClearMouseOvers()
        'Clears all mouse overs
        For Each Tab As VeltaNoViewTab In Tabs
            Tab.MouseOverCloseButton = False
        Next Tab
        MenuIcon.MouseOver = False
        MouseOverTab = Nothing
        LeftScrollButton.MouseOver = False
        RightScrollButton.MouseOver = False
    End Sub

    Public Sub MoveItemsTray(ByRef PreviousMousePosition As Point, ByVal NewMousePosition As Point)
    End Sub

    ''' <summary>
    ''' Matches by reference and returns the first tab holding this view, or Nothing.
    ''' </summary>
    Public Function GetTabFromView(ByVal SourceView As VeltaNoView) As VeltaNoViewTab
        'Retrieves the tab that contains the view

        For Each Tab As VeltaNoViewTab In Tabs
            If Tab.View Is SourceView Then
                Return Tab
            End If
        Next Tab

        'Couldn't find the tab, so returns nothing
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads each tab's own hover flag rather than the tray's MouseOverTab property.
    ''' </summary>
    Private Function GetMouseOverTab() As VeltaNoViewTab
        'Returns the tab over which the mouse is currently over
        For Each Tab As VeltaNoViewTab In Tabs
            If Tab.MouseOverTab = True Then
                Return (Tab)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Stores the captured position for the drag logic. When Reset reports True, the method returns
    ''' without requesting a repaint.
    ''' </summary>
    Private Sub ProcessMouseMoveWithCapture(ByVal MousePosition As Point)
        'Allows access to processed variables from move thread 
        ViewTabTrayCaptured = True
        MouseOverPosition = MousePosition

        'Resets view tab moving position
        If ViewTabMovingPosition.Reset(MouseOverPosition) = True Then
            Exit Sub
        End If

        'Forces a redraw of the tray
        Invalidate()
    End Sub

    ''' <summary>
    ''' Removes from the last index down, so if Remove takes the tab out of Tabs, the indexes still
    ''' to visit are not shifted.
    ''' </summary>
    Public Sub CloseAllTabs()
        'Proceeds with the deletion
        For IndexL As Integer = Tabs.Count - 1 To 0 Step -1
            Dim Tab As VeltaNoViewTab = Tabs.Item(IndexL)
            Tab.Remove(False)
        Next IndexL
    End Sub

    ''' <summary>
    ''' The active tab is kept, judged by each tab's IsActiveTab flag; the others are removed from
    ''' the end down.
    ''' </summary>
    Public Sub CloseAllTabsExceptActiveOne()
        'Proceeds with the deletion
        For IndexL As Integer = Tabs.Count - 1 To 0 Step -1
            Dim Tab As VeltaNoViewTab = Tabs.Item(IndexL)
            If Tab.IsActiveTab = False Then
                Tab.Remove(False)
            End If
        Next IndexL
    End Sub

    ''' <summary>
    ''' Pops the forward stack and activates that tab with the flag raised, so the history step
    ''' inside it does not push onto the forward stack again. Errors are swallowed.
    ''' </summary>
    Public Sub ActivateNextTab()
        Try
            'activates next tab by POping th tab to activate out of next activated tabs stack
            'Returns if nothing to activate
            If NextActivatedTabs.Count < 1 Then
                Exit Sub
            End If

            'Pops the tab to activate and activates it
            Dim TabToActivate As VeltaNoViewTab = NextActivatedTabs.Pop
            TabActivatedFromShowPreviousTabFunction = True
            TabToActivate.Activate(False)
            TabActivatedFromShowPreviousTabFunction = False
        Catch ex As Exception
            'Error encountered, skips!
        End Try
    End Sub

    ''' <summary>
    ''' Pops the current tab and keeps it for going forward, then pops until it finds a tab still in
    ''' Tabs, discarding closed ones. Example: back stack A, B, C with C on top gives forward [C],
    ''' pops B and returns it, leaving [A]. If B had been closed, it would be dropped and A
    ''' returned.
    ''' </summary>
    Public Function GetPreviousTab(Optional ByVal Activate As Boolean = True) As VeltaNoViewTab
        Try
            'function returns previous tab in the previous activated tabs stack


            'Returns nothing if stack is empty or contains only the active tab
            If PreviousActivatedTabs.Count < 2 Then
                Return Nothing
            End If

            'Pops out of stack the active tab and pushes it to the next activated tabs stack (only if the tab to get was not activated)
            Dim ActiveTabToPush As VeltaNoViewTab = PreviousActivatedTabs.Pop
            If Not TabActivatedFromShowPreviousTabFunction Then
                NextActivatedTabs.Push(ActiveTabToPush)
            Else
                NextActivatedTabs.Clear()
            End If


            'Then the previous tab within th elist of tabs
            Do While PreviousActivatedTabs.Count > 0
                Dim TabToPotentiallyReturn As VeltaNoViewTab = PreviousActivatedTabs.Pop
                If Tabs.Contains(TabToPotentiallyReturn) Then
                    If Activate Then
                        TabToPotentiallyReturn.Activate(False)
                    End If
                    Return TabToPotentiallyReturn
                End If
            Loop
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Skips only a repeat of the top entry, so A, B, A stays as three entries while A, A becomes
    ''' one.
    ''' </summary>
    Public Sub AddToActivatedTabStack(ByVal ViewTab As VeltaNoViewTab)
        Try
            'adds the viewtab to the previous activated tabs stack
            If PreviousActivatedTabs.Count > 0 Then
                If PreviousActivatedTabs.Peek Is ViewTab Then
                    Exit Sub
                End If
            End If
            PreviousActivatedTabs.Push(ViewTab)
        Catch ex As Exception
            'error encountered, failed
        End Try
    End Sub

    ''' <summary>
    ''' Purges a tab from both histories so it cannot be returned after closing.
    ''' </summary>
    Public Sub RemoveTabFromNextAndPreviousStacks(ByVal CurrentTab As VeltaNoViewTab)
        'removes the tab from the nextactivated tabs and previous activated tabs stacks
        RemoveTabFromStack(CurrentTab, PreviousActivatedTabs)
        RemoveTabFromStack(CurrentTab, NextActivatedTabs)
    End Sub

    ''' <summary>
    ''' Pops everything into a temporary stack, skipping every occurrence of the tab, then pushes
    ''' the rest back. Reversing twice restores the original order.
    ''' </summary>
    Private Sub RemoveTabFromStack(ByVal CurrentTab As VeltaNoViewTab, ByRef CurrentStack As Stack(Of VeltaNoViewTab))
        'Removes the current tab from the current stack
        If CurrentStack.Contains(CurrentTab) Then
            Dim TempStack As New Stack(Of VeltaNoViewTab)
            Do While CurrentStack.Count > 0
                Dim TabToStore As VeltaNoViewTab = CurrentStack.Pop
                If TabToStore Is CurrentTab Then
                    Continue Do
                End If
                TempStack.Push(TabToStore)
            Loop
            Do While TempStack.Count > 0
                CurrentStack.Push(TempStack.Pop)
            Loop
        End If
    End Sub

    Public Sub ReactToMouseScroll(ByVal e As MouseEventArgs) Implements IVeltaNoScrollableControl.ReactToMouseScroll
        'Called by the form to displace the horizontal position of the tab
        Try
            ' Delta divided by its absolute value gives +1 or -1, so each notch moves the strip 30
            ' pixels: Delta -120 lowers the offset by 30. A zero Delta gives NaN, CInt throws, and
            ' the offset resets to 0.
            ItemsTrayDelta += CInt(e.Delta / Math.Abs(e.Delta)) * 30
        Catch ex As Exception
            ItemsTrayDelta = 0
        End Try
    End Sub

    ''' <summary>
    ''' A tab not already in the list is still inserted at the front, because Remove simply finds
    ''' nothing to remove.
    ''' </summary>
    Public Sub MoveTabToFirstPosition(ByVal ViewTab As VeltaNoViewTab)
        'Moves the view tab to first position (when ever hit)
        Tabs.Remove(ViewTab)
        Tabs.Insert(0, ViewTab)
        ' The overridden Refresh refreshes every tab before repainting.
        Refresh()
    End Sub

    Private Sub SetHeight()
        'Measures size of text in Arial
        Me.Height = 35
        ' Keeps 18 pixels beyond the text height. Text 15 high gives 33, so 35 stays; text 20 high
        ' gives 38.
        If Height < ReferenceTextHeight + 18 Then
            Height = ReferenceTextHeight + 18
        End If
    End Sub

#End Region

#Region "IVeltaNoScrollableControl interface"
    ''' <summary>
    ''' Snapshots the current drawing into the background image, laid out at the origin without
    ''' scaling. Each call creates a new bitmap, so it is paired with ThawControlDrawing.
    ''' </summary>
    Public Sub FreezeControlDrawing() Implements ElviNo.VeltaNoInterfaces.IVeltaNoScrollableControl.FreezeControlDrawing
        'Creates a bitmap of the screen

        Dim BitMap As New Bitmap(Me.Width, Me.Height)

        Me.DrawToBitmap(BitMap, Me.DisplayRectangle)

        'Sets editor form background image to that bitmap
        Me.BackgroundImageLayout = ImageLayout.None
        Me.BackgroundImage = BitMap
    End Sub

    Public Sub ThawControlDrawing() Implements ElviNo.VeltaNoInterfaces.IVeltaNoScrollableControl.ThawControlDrawing
        'Disposes bitmap used to store screen while scrolling and removes it as well
        Dim ReferenceImage As Image = Me.BackgroundImage
        Me.BackgroundImage = Nothing
        If Not (ReferenceImage Is Nothing) Then
            ReferenceImage.Dispose()
        End If
    End Sub


#End Region
    ''' <summary>
    ''' Each tab refreshes itself first, then the base Refresh repaints the control at once.
    ''' </summary>
    Public Overrides Sub Refresh()
        'Forces a refresh of all tabs
        For Each VeltaNoViewTab As VeltaNoViewTab In Tabs
            VeltaNoViewTab.RefreshTab()
        Next
        MyBase.Refresh()
    End Sub
#Region "Event handlers"

    ''' <summary>
    ''' Releases the bold font and the eagerly created close-button brushes and pens.
    ''' </summary>
    Private Sub VeltaNoViewTabTray_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        'Disposes class specific variables
        If Not _FontTabSelected Is Nothing Then
            _FontTabSelected.Dispose()
        End If
        _StandardCloseButtonFillBrush.Dispose()
        _DarkModeCloseButtonFillBrush.Dispose()
        _StandardTabMouseOverCloseXPen.Dispose()
        _DarkModeTabMouseOverCloseXPen.Dispose()
        _StandardTabCloseXPen.Dispose()
        _DarkModeTabCloseXPen.Dispose()
    End Sub

    ''' <summary>
    ''' Recorded on mouse down and passed to MoveItemsTray while the mouse is captured away from any
    ''' tab.
    ''' </summary>
    Private _PreviousMouseDownPosition As Point

    Private Sub VeltaNoViewTabTray_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' Mouse input is ignored while a threaded process runs.
        If ElviNo.VeltaNoThreadingProcess.ThreadingInProcess = True Then
            'Abort
            Exit Sub
        End If
        _PreviousMouseDownPosition = e.Location
        ' A press on a scroll button ends handling here.
        If LeftScrollButton.SetMouseOver(e.Location) Then
            Exit Sub
        End If
        If RightScrollButton.SetMouseOver(e.Location) Then
            Exit Sub
        End If
        'Selects tab
        If Not (MouseOverTab Is Nothing) Then
            ' The hovered tab, set by earlier mouse moves, handles the press.
            MouseOverTab.SubHitTest(e.Location, MouseActions.MouseDown)
        End If
        'Resets view tab moving position
        ViewTabMovingPosition.Reset()
    End Sub

    ''' <summary>
    ''' Clears hover and drag state and repaints at once, so no highlight or drop line remains after
    ''' the mouse leaves.
    ''' </summary>
    Private Sub VeltaNoViewTabTray_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave
        ClearMouseOvers()
        ViewTabMovingPosition.Reset()
        Refresh()
    End Sub

    Private Sub VeltaNoViewTabTray_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        If ElviNo.VeltaNoThreadingProcess.ThreadingInProcess = True Then
            'Abort
            Exit Sub
        End If

        ' Registers this tray with the editor form as the control under the mouse.
        If Not (ParentTray.ParentEditorForm Is Nothing) Then
            ParentTray.ParentEditorForm.ControlUnderMouse = Me
        End If
        If LeftScrollButton.SetMouseOver(e.Location) Then
            Exit Sub
        End If

        If RightScrollButton.SetMouseOver(e.Location) Then
            Exit Sub
        End If


        'Test for drag operations
        If Me.Capture = False Then
            'Test for menu icon
            If MenuIcon.HitTest(e.Location) Then
                'Initializes menu icon
                ClearMouseOvers()
                MouseOverTab = Nothing
                MenuIcon.MouseOver = True
            Else
                MenuIcon.MouseOver = False
                Dim NewMouseOverView As VeltaNoViewTab = HitTest(e.Location)
                If NewMouseOverView IsNot Nothing Then
                    MouseOverTab = NewMouseOverView
                    MouseOverTab.SubHitTest(e.Location, MouseActions.MouseMove)
                End If
            End If
        Else
            'The mouse is captured, trying a tab drag operation
            If Not (MouseOverTab Is Nothing) Then
                'Processes mouse moves with the mouse down on tabs 
                'Will move display point  if moving the mouse too close to icons
                'or avoid moving a tab that stays in place too long
                ProcessMouseMoveWithCapture(e.Location)
            Else
                'User is trying to displace the items tray
                MoveItemsTray(_PreviousMouseDownPosition, e.Location)
            End If
        End If

    End Sub

    Private Sub VeltaNoViewTabTray_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        If ElviNo.VeltaNoThreadingProcess.ThreadingInProcess = True Then
            'Abort
            Exit Sub
        End If
        'Test for menu icon
        If MenuIcon.MouseOver Then
            'Gets screen point
            Dim ScreenPoint As Point = Me.PointToScreen(e.Location)

            'Initializes context menu
            MenuIcon.InitialiseContextMenu()

            'menu process the menu icon of items tray
            MenuIcon.ContextMenu.Show(ScreenPoint)
        Else
            ViewTabMovingPosition.ExecuteMoveViewTab()
        End If
    End Sub

    Private Sub VeltaNoViewTabTray_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseWheel
        If ElviNo.VeltaNoThreadingProcess.ThreadingInProcess = True Then
            'Abort
            Exit Sub
        End If
    End Sub

    Private Sub VeltaNoViewTabTray_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        If ElviNo.VeltaNoThreadingProcess.ThreadingInProcess = True Then
            'Abort
            Exit Sub
        End If

        'checks if the background color has changed
        If Not (Me.BackColor = BackGroundColor) Then
            Me.BackColor = BackGroundColor
        End If
        ' The drop-position line is drawn after everything else so it shows over the tabs.
        Draw(e.Graphics)

        'Draws view tab moving position, if necessary
        ViewTabMovingPosition.DrawPositionLine(e.Graphics)
    End Sub
#End Region
End Class
