' Builds the main editor layout and keeps it sized and coloured. An outer split container fills
' this panel: its left panel holds an inner split container with the main view beside the view
' tray, and its right panel stacks the library editor above the options view. Two expand buttons
' docked at the edges collapse and restore the inner left panel and the outer right panel. The
' splitter-moved handlers store each splitter distance in its button so a later expand can restore
' it, and they clamp the outer splitter so the library keeps its minimum width. The Initialising
' flag stays set for the whole constructor: while it is set, size changes position the outer
' splitter and the width clamp does nothing.
Imports ElviNo
Imports RalraRia
Imports ElviNo.VeltaNoInterfaces

Public Class VeltaNoMainEditorContainer
    Inherits Panel

    Public Sub New(ByVal CurrentSession As ElviNo.VeltaNoSession, ByVal ContainerControl As Control)

        ' The inner container is set up before it is parented, and its left panel is fixed so that
        ' resizing the window changes only the view tray's width.
        TopSplitContainer.SplitterWidth = 3
        TopSplitContainer.SplitterDistance = 300
        TopSplitContainer.FixedPanel = FixedPanel.Panel1

        ' WinForms docks children from the last added back to the first, so the two buttons added
        ' after this fill container take the outer edges and the fill container gets the space
        ' between them.
        Me.Controls.Add(LowerSplitContainer)
        LowerSplitContainer.SplitterWidth = 3
        LowerSplitContainer.Dock = DockStyle.Fill
        LowerSplitContainer.Panel1.Controls.Add(TopSplitContainer)
        TopSplitContainer.Dock = DockStyle.Fill

        ' The button reads its split container's distance when it is constructed, so both split
        ' containers must already exist. Here the left button starts with 300 as its restore
        ' distance.
        _LeftPanelCollapseButton = New VeltaNoPanelExpandButton(VeltaNoPanelExpandButton.Positions.Left, TopSplitContainer.Panel1)
        Me.Controls.Add(LeftPanelCollapseButton)

        _RightPanelCollapseButton = New VeltaNoPanelExpandButton(VeltaNoPanelExpandButton.Positions.Right, LowerSplitContainer.Panel2)
        Me.Controls.Add(RightPanelCollapseButton)

        ' Fixing the right panel keeps the library column's width constant when the window is
        ' resized.
        LowerSplitContainer.FixedPanel = FixedPanel.Panel2

        LowerSplitContainer.IsSplitterFixed = False

        _MainView = New VeltaNoView(CurrentSession, VeltaNoViewSetups.FullControls, Nothing, Orientation.Horizontal, Nothing, Nothing, False)
        TopSplitContainer.Panel1.Controls.Add(MainView)

        TopSplitContainer.Panel2.Controls.Add(ViewTray)

        Me.BackColor = Color.FromArgb(255, 78, 78, 78)

        ' The library editor is created here, before the form's later size changes reach the
        ' SizeChanged handler, which reads its MinimumWidth.
        _LibraryEditor = New GalveLix.VeltaNoLibraryEditor
        _LibraryEditor.Dock = DockStyle.Fill

        LibraryAndOptionsTreeViewSplitContainer.Orientation = Orientation.Horizontal
        LowerSplitContainer.Panel2.Controls.Add(LibraryAndOptionsTreeViewSplitContainer)
        LibraryAndOptionsTreeViewSplitContainer.Dock = DockStyle.Fill

        LibraryAndOptionsTreeViewSplitContainer.Panel1.Controls.Add(LibraryEditor)

        ' The options view is rooted at the session's options object and uses the query stored
        ' under the key "Configurations".
        Dim ConfigsQuery = VeltaNoGlobalStuff.Session.OptionsViewRootObject.ExplorerQueries(Nothing)("Configurations")
        _OptionsView = New VeltaNoView(VeltaNoGlobalStuff.Session.OptionsViewRootObject, VeltaNoViewSetups.NoControls, Nothing, Orientation.Vertical, ConfigsQuery, Nothing, False)
        LibraryAndOptionsTreeViewSplitContainer.Panel2.Controls.Add(OptionsView)

        ' This call needs both views to exist first, because it may select the main view's root
        ' row and it always refreshes the options view.
        SetOptionViewDisplay()

        Me.Dock = DockStyle.Fill

        ContainerControl.Controls.Add(Me)

        ' The flag is cleared last, so the SizeChanged events raised by docking and by being added
        ' to ContainerControl still count as initial layout.
        Initialising = False

    End Sub


    Private Property Initialising() As Boolean = True

    Private WithEvents _LowerSplitContainer As New SplitContainer
    Public ReadOnly Property LowerSplitContainer() As SplitContainer
        Get
            Return _LowerSplitContainer
        End Get
    End Property

    Private WithEvents _TopSplitContainer As New SplitContainer
    Public ReadOnly Property TopSplitContainer() As SplitContainer
        Get
            Return _TopSplitContainer
        End Get
    End Property


    Private ReadOnly Property LeftPanelCollapseButton() As VeltaNoPanelExpandButton

    Private ReadOnly Property RightPanelCollapseButton() As VeltaNoPanelExpandButton


    Private WithEvents _ViewTray As New VeltaNoViewTray

    Public ReadOnly Property ViewTray() As VeltaNoViewTray
        Get
            Return _ViewTray
        End Get
    End Property

    Private _MainView As VeltaNoView

    Public Overloads ReadOnly Property MainView() As VeltaNoView
        Get
            Return _MainView
        End Get
    End Property

    Private _LibraryEditor As VeltaNoLibraryEditor
    Public Overloads ReadOnly Property LibraryEditor() As VeltaNoLibraryEditor
        Get
            Return _LibraryEditor
        End Get
    End Property
    Private _LibraryAndOptionsTreeViewSplitContainer As New SplitContainer
    Public ReadOnly Property LibraryAndOptionsTreeViewSplitContainer() As SplitContainer
        Get
            Return _LibraryAndOptionsTreeViewSplitContainer
        End Get
    End Property
    Private _OptionsView As VeltaNoView
    Public ReadOnly Property OptionsView() As VeltaNoView
        Get
            Return _OptionsView
        End Get
    End Property

    Private _StandardBackGroundColor As Color
    Private _DarkModeBackGroundColor As Color

    ''' <summary>
    ''' Both colours are filled in on first use, when they are still Color.Empty. The getter then
    ''' picks one by comparing the session's DarkMode with True.
    ''' </summary>
    Private ReadOnly Property BackGroundColor() As Color
        Get
            Const DarkMode As Boolean = True
            If _StandardBackGroundColor.IsEmpty OrElse _DarkModeBackGroundColor.IsEmpty Then
                _StandardBackGroundColor = Color.FromArgb(255, 78, 78, 78)
                _DarkModeBackGroundColor = Color.FromArgb(255, 220, 220, 220)
            End If
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case DarkMode
                    Return _DarkModeBackGroundColor
                Case Else
                    Return _StandardBackGroundColor
            End Select
        End Get
    End Property

    Public ReadOnly Property PanelCollapseButtonWidth As Integer
        Get
            Return RightPanelCollapseButton.Width
        End Get
    End Property

    ''' <summary>
    ''' The main view is always refreshed. The tray, library and options view are skipped while the
    ''' session suspends refreshing.
    ''' </summary>
    Public Overrides Sub Refresh()
        MainView.Refresh()
        If VeltaNoGlobalStuff.Session.SuspendRefresh = True Then Exit Sub
        ViewTray.Refresh()
        LibraryEditor.Refresh()
        OptionsView.Refresh()
    End Sub

    ''' <summary>
    ''' Every tab's view and the options view are marked for repainting. Any exception raised during
    ''' the walk is swallowed.
    ''' </summary>
    Public Sub InvalidateViews()
        Try
            If ViewTray Is Nothing Then Exit Sub
            If ViewTray.ViewTabTray Is Nothing Then Exit Sub
            For Each VT In ViewTray.ViewTabTray.Tabs
                VT.View.Invalidate()
            Next VT
            If OptionsView IsNot Nothing Then
                OptionsView.Invalidate()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The inner splitter is given at least 200 px, and the main view's own splitter is placed 150
    ''' px above the bottom. For example, a height of 800 puts it at 650.
    ''' </summary>
    Public Sub SetSizesOnFirstDisplay()
        If TopSplitContainer.SplitterDistance < 200 Then TopSplitContainer.SplitterDistance = 200
        If Me.Height > 150 Then MainView.SplitterDistance = Me.Height - 150
    End Sub

    ''' <summary>
    ''' The limit is the container width minus the library's minimum width minus its current maximum
    ''' indent. For example, 1200 − 300 − 40 = 860, so a splitter at 900 is moved to 860 and the
    ''' function returns True. Any exception, such as a missing current library, also returns True,
    ''' which makes the splitter-moved handler stop early.
    ''' </summary>
    Public Function EnsureMinimalLibraryWidth() As Boolean
        Try
            Dim Corrected As Boolean
            If Initialising = False Then
                Dim MaxSplitterDistance = LowerSplitContainer.Width - LibraryEditor.MinimumWidth - LibraryEditor.CurrentLibrary.CurrentMaxIndentValue
                If LowerSplitContainer.SplitterDistance > MaxSplitterDistance Then
                    LowerSplitContainer.SplitterDistance = MaxSplitterDistance
                    Corrected = True
                End If
            End If
            Return Corrected
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' When the options tree is hidden, the main view's root row is selected as well.
    ''' </summary>
    Public Sub SetOptionViewDisplay()
        If VeltaNoGlobalStuff.Session.OptionTreeViewDisplayed = True Then
            LibraryAndOptionsTreeViewSplitContainer.Panel2Collapsed = False
        Else
            LibraryAndOptionsTreeViewSplitContainer.Panel2Collapsed = True
            MainView.TreeView.RootRow.Selected = True
        End If
        OptionsView.Refresh()
    End Sub

    ''' <summary>
    ''' The tab tray and the views that are currently displayed are frozen. Each freeze should be
    ''' followed by ThawGalveLixDisplay.
    ''' </summary>
    Public Sub FreezeGalveLixDisplay()
        If ViewTray IsNot Nothing AndAlso ViewTray.ViewTabTray IsNot Nothing Then
            ViewTray.ViewTabTray.FreezeControlDrawing()
            For Each ViewTab In ViewTray.ViewTabTray.Tabs
                If ViewTab.View IsNot Nothing AndAlso ViewTab.View.IsDisplayed = True Then
                    ViewTab.View.FreezeGalveLixDisplay()
                End If
            Next ViewTab
        End If
    End Sub

    ''' <summary>
    ''' Every view that is not Nothing is thawed, whether or not it is displayed.
    ''' </summary>
    Public Sub ThawGalveLixDisplay()
        If ViewTray IsNot Nothing AndAlso ViewTray.ViewTabTray IsNot Nothing Then
            ViewTray.ViewTabTray.ThawControlDrawing()
            For Each ViewTab In ViewTray.ViewTabTray.Tabs
                If ViewTab.View IsNot Nothing Then
                    ViewTab.View.ThawGalveLixDisplay()
                End If
            Next ViewTab
        End If
    End Sub

    Private Sub _TopSplitContainer_GotFocus(sender As Object, e As EventArgs) Handles _TopSplitContainer.GotFocus
        Me.Focus()
    End Sub

    ''' <summary>
    ''' The distance is kept so that the left button can restore this width after a collapse.
    ''' </summary>
    Private Sub _TopSplitContainer_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles _TopSplitContainer.SplitterMoved
        If LeftPanelCollapseButton Is Nothing Then Exit Sub
        LeftPanelCollapseButton.LastSplitterDistance = LeftPanelCollapseButton.AssociatedParentSplitContainer.SplitterDistance
    End Sub

    Private Sub _LowerSplitContainer_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles _LowerSplitContainer.SplitterMoved


        ' If the splitter had to be clamped, or the check threw, the handler returns at once: the
        ' distance is not recorded and nothing is refreshed in this call.
        If RightPanelCollapseButton Is Nothing Then Exit Sub
        Dim Corrected = EnsureMinimalLibraryWidth()
        If Corrected = True Then
            Exit Sub
        End If
        RightPanelCollapseButton.LastSplitterDistance = RightPanelCollapseButton.AssociatedParentSplitContainer.SplitterDistance
        If LibraryEditor IsNot Nothing AndAlso LibraryEditor.CurrentLibrary IsNot Nothing Then LibraryEditor.Refresh()
        If LibraryAndOptionsTreeViewSplitContainer.Panel2Collapsed = False AndAlso OptionsView IsNot Nothing Then OptionsView.Refresh()
        ' The hosting editor form, if there is one, gets a chance to adjust its dark-screen size
        ' and text to the new layout.
        Dim ThisForm = TryCast(VeltaNoControlDisplayTools.GetParentVeltaNoForm(Me), VeltaNoEditorForm)
        If ThisForm IsNot Nothing Then ThisForm.SetDarkScreenSizeAndTextIfNeeded()
    End Sub

    Private Sub VeltaNoMainEditorContainer_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        Try
            ' The splitter is placed only during construction, so that the right panel is exactly
            ' the library's minimum width. For example, with a width of 1000, 650 exceeds
            ' Panel2MinSize, so the distance becomes 1000 − MinimumWidth. If anything throws, the
            ' splitter falls back to 1.
            If Initialising = True Then
                Dim Width = LowerSplitContainer.Width - 350
                If Width > LowerSplitContainer.Panel2MinSize Then
                    LowerSplitContainer.SplitterDistance = LowerSplitContainer.Width - LibraryEditor.MinimumWidth
                End If
            End If
        Catch ex As Exception
            LowerSplitContainer.SplitterDistance = 1
        End Try
    End Sub

    ''' <summary>
    ''' Setting BackColor makes the control repaint, so each paint handler assigns the colour only
    ''' when it differs from the dark-mode choice.
    ''' </summary>
    Private Sub VeltaNoMainEditorContainer_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        If Me.BackColor <> BackGroundColor Then Me.BackColor = BackGroundColor
    End Sub
    Private Sub _LowerSplitContainer_Paint(sender As Object, e As PaintEventArgs) Handles _LowerSplitContainer.Paint
        If LowerSplitContainer.BackColor <> BackGroundColor Then LowerSplitContainer.BackColor = BackGroundColor
    End Sub
    Private Sub _TopSplitContainer_Paint(sender As Object, e As PaintEventArgs) Handles _TopSplitContainer.Paint
        If TopSplitContainer.BackColor <> BackGroundColor Then TopSplitContainer.BackColor = BackGroundColor
    End Sub
End Class
