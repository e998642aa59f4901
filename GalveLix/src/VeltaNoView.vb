' Hosts one object in a split view: the first panel holds a tree or grid built by VeltaNoTreeView,
' and the second holds a VeltaNoGraphicalDisplay. It keeps the two panels, the ribbon items that
' toggle them and the form's zoom and grid items in step. The constructor picks which panels start
' collapsed from the setup type, ribbon clicks come back through ExecuteFunctionCall by function
' call name, and the panel SizeChanged handlers then update ribbon item statuses and the splitter
' position. Two Shared fields are common to every view: the view last set active, and the last
' shown or hidden state of the graphical panel, which later GraphicalImport views read when they
' open. SnapToGrid combines the parent editor form's snap ribbon items with the graphical
' display's current drawing state to give one snap mode.
Imports ElviNo

Public Class VeltaNoView
    Inherits SplitContainer
    Implements VeltaNoInterfaces.IVeltaNoView, VeltaNoInterfaces.IVeltaNoMenuCaller

#Region "Attributes"
    ''' <summary>
    ''' Function call names carried by ribbon items; ExecuteFunctionCall matches
    ''' RibbonItem.FunctionCall against them to pick the action.
    ''' </summary>
    Protected Const cstShowOrHideTreeView = "ShowOrHideTreeView"
    Public Const cstSendToExplorer = "SendToExplorer"
    Public Const cstShowAttributeNames As String = "ShowAttributeNames"

    Private _RootObject As VeltaNoObject
    Private _ParentViewTray As VeltaNoViewTray
    Private _ParentViewTab As VeltaNoViewTab
    ''' <summary>
    ''' WithEvents copies of Panel1 and Panel2 let the SizeChanged and Paint handlers below attach
    ''' to the two split panels.
    ''' </summary>
    Private WithEvents _TreeViewPanel As SplitterPanel = Me.Panel1
    Private WithEvents _GraphicalDisplayPanel As SplitterPanel = Me.Panel2

    Private _TreeView As VeltaNoTreeView
    Private _TreeViewContainer As New VeltaNoContainer
    Private _GraphicalDisplay As VeltaNoGraphicalDisplay
    Private _GraphicalDisplayContainer As New VeltaNoContainer
    Private _ShowOrHideGraphicalDisplayRibbonItem As VeltaNoRibbonItem
    Private _ShowOrHideTreeViewRibbonItem As VeltaNoRibbonItem
    Private _ShowEmptyTextNamesRibbonItem As VeltaNoRibbonItem
    ''' <summary>
    ''' True from construction until the constructor's last line, and again briefly in
    ''' SizeGraphicalDisplayUponShown. While it is True, the tree panel SizeChanged handler skips
    ''' its automatic resize and zoom.
    ''' </summary>
    Private _Initialising As Boolean = True
    ''' <summary>
    ''' Shared by all views: whichever view last called SetAsActiveView. IsActiveView compares
    ''' against it.
    ''' </summary>
    Private Shared _ViewInAction As VeltaNoView
    Private _LastKeyCodePressed As Windows.Forms.Keys
    ''' <summary>
    ''' Shared by all views, so hiding the graphical panel in one view makes the next
    ''' GraphicalImport view open with it collapsed, unless that view has a drawing import.
    ''' </summary>
    Private Shared _PreviousGraphicalDisplayStatus As PreviousGraphicalDisplayStatuses = PreviousGraphicalDisplayStatuses.Shown
    ''' <summary>
    ''' Both start empty and are filled on the first read of BackGroundColor.
    ''' </summary>
    Private _StandardBackGroundColor, _DarkModeBackGroundColor As Color

#End Region 'Attributes

#Region "Constructors"
    ''' <summary>
    ''' Builds both panels, then collapses one according to Type. Initialising stays True
    ''' throughout, so size events raised while panels are added and collapsed do not trigger the
    ''' automatic graphical resize.
    ''' </summary>
    Public Sub New(ByVal RootObject As VeltaNoObject, _
                Optional ByVal Type As VeltaNoInterfaces.VeltaNoViewSetups = VeltaNoInterfaces.VeltaNoViewSetups.Equipment, _
                Optional ByVal ParentViewTray As VeltaNoViewTray = Nothing, _
                Optional ByVal PanelOrientation As Orientation = Orientation.Vertical, _
                Optional ByVal InitialQuery As VeltaNoExplorerQuery = Nothing, _
                Optional ByVal ParentTab As VeltaNoViewTab = Nothing, _
                Optional ByVal NoThreadingOnQuery As Boolean = False)
        _RootObject = RootObject
        ' A layout block root is switched to its Top layer before any display is built for it.
        Dim GraphicalBlock As VeltaNoLayoutBlock = TryCast(Me.RootObject, VeltaNoLayoutBlock)

        If GraphicalBlock IsNot Nothing Then GraphicalBlock.ActiveLayer = VeltaNoLayoutBlock.Layers.Top


        _ParentViewTab = ParentTab
        Me.Orientation = PanelOrientation
        _ParentViewTray = ParentViewTray

        ' This fixed color is replaced on the first paint by BackGroundColor, which follows the
        ' session's dark mode setting.
        Me.BackColor = [Color].FromArgb(255, 78, 78, 78)
        Me.Panel2.Controls.Add(Me.GraphicalDisplayContainer)
        Me.GraphicalDisplayContainer.BackColor = [Color].FromArgb(255, 245, 245, 245)
        '
        '_GraphicalDisplay
        '
        Me._GraphicalDisplay = New GalveLix.VeltaNoGraphicalDisplay()
        Me.GraphicalDisplayContainer.Controls.Add(Me.GraphicalDisplay)
        ' RealArea starts at 200 by 150, so SizeGraphicalDisplayUponShown works from a ratio of
        ' 1.333 until something changes it.
        Me.GraphicalDisplayContainer.RealArea.Width = 200
        Me.GraphicalDisplayContainer.RealArea.Height = 150
        Me.GraphicalDisplayContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GraphicalDisplayContainer.PaddingColor = Color.FromArgb(255, 128, 128, 128)
        '
        '_TreeView
        '
        Dim TreeViewSetup As VeltaNoInterfaces.TreeViewSetups = VeltaNoInterfaces.TreeViewSetups.TreeView
        ' Passing an initial query makes the first panel open as a grid instead of a tree.
        If InitialQuery IsNot Nothing Then TreeViewSetup = VeltaNoInterfaces.TreeViewSetups.Grid
        ' The Boolean argument is True only for the MultipleItems setup.
        Me._TreeView = New GalveLix.VeltaNoTreeView(Me.RootObject, Me.TreeViewContainer, TreeViewSetup, _
                                            InitialQuery, Type = VeltaNoInterfaces.VeltaNoViewSetups.MultipleItems, _
                                            NoThreadingOnQuery)
        Me.TreeViewContainer.RoundedCorners = False
        Me.TreeViewContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Controls.Add(Me.TreeViewContainer)
        ' Equipment and MultipleItems show only the tree panel, and GraphicalObject shows only the
        ' graphical panel. GraphicalImport leaves the tree panel as it is and shows the graphical
        ' panel when the shared previous status is Shown or the display has a drawing import.
        Select Case Type
            Case VeltaNoInterfaces.VeltaNoViewSetups.Equipment, VeltaNoInterfaces.VeltaNoViewSetups.MultipleItems
                Me.Panel2Collapsed = True
                Me.Panel1Collapsed = False
            Case VeltaNoInterfaces.VeltaNoViewSetups.GraphicalObject
                Me.GraphicalDisplay.SourceVeltaNoObject = RootObject
                Me.Panel2Collapsed = False
                Me.Panel1Collapsed = True
            Case VeltaNoInterfaces.VeltaNoViewSetups.GraphicalImport
                Me.GraphicalDisplay.SourceVeltaNoObject = Me.RootObject
                If (Me.PreviousGraphicalDisplayStatus = PreviousGraphicalDisplayStatuses.Shown) OrElse (Me.GraphicalDisplay.SourceVeltaNoDrawingImport IsNot Nothing) Then
                    Me.Panel2Collapsed = False
                Else
                    Me.Panel2Collapsed = True
                End If
        End Select
        '
        '_TreeView
        '
        If Me.ParentViewTray IsNot Nothing Then
            Me.TreeViewContainer.RoundedCorners = False
        Else
            Me.TreeViewContainer.RoundedCorners = True
        End If
        ' With Panel2 fixed, resizing the whole view changes the tree panel's size and keeps the
        ' graphical panel's size.
        Me.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Visible = True
        ' A top-level graphical block opens with empty attribute names shown. This goes through
        ' the ShowEmptyAttributeNames setter, which creates the standalone ribbon item.
        If Me.IsRootObjectGraphicalBlock Then Me.ShowEmptyAttributeNames = True
        Dim RootObjectAsGraphicalObject = TryCast(Me.RootObject, VeltaNoGraphicalObject)
        If RootObjectAsGraphicalObject IsNot Nothing Then
            ' Connections of a graphical root object are updated before the view finishes
            ' initialising.
            RootObjectAsGraphicalObject.UpdateConnections()
        End If
        Me.Initialising = False
    End Sub

#End Region 'Constructors

#Region "Properties"

    ''' <summary>
    ''' Set once by the constructor and cleared when the view is disposed.
    ''' </summary>
    Public ReadOnly Property RootObject() As ElviNo.VeltaNoObject
        Get
            Return _RootObject
        End Get
    End Property

    Public ReadOnly Property ParentViewTray() As VeltaNoViewTray
        Get
            Return _ParentViewTray
        End Get
    End Property

    Public ReadOnly Property ParentViewTab As VeltaNoViewTab
        Get
            Return _ParentViewTab
        End Get
    End Property

    ''' <summary>
    ''' Looks up the enclosing form through the control hierarchy; gives Nothing while the view has
    ''' no such form.
    ''' </summary>
    Public ReadOnly Property ParentVeltaNoUI() As VeltaNoInterfaces.IVeltaNoUI Implements VeltaNoInterfaces.IVeltaNoView.ParentVeltaNoUI
        Get
            Dim VeltaNoFormAsIVeltaNoUI = VeltaNoControlDisplayTools.GetParentVeltaNoForm(Me)
            If VeltaNoFormAsIVeltaNoUI IsNot Nothing Then Return VeltaNoFormAsIVeltaNoUI
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property ParentVeltaNoEditorForm As VeltaNoEditorForm
        Get
            ' Nothing when there is no hosting form or when the hosting form is another kind of
            ' VeltaNoForm.
            Return TryCast(Me.ParentVeltaNoForm, VeltaNoEditorForm)
        End Get
    End Property

    Private ReadOnly Property TreeViewPanel As SplitterPanel
        Get
            Return _TreeViewPanel
        End Get
    End Property

    Private ReadOnly Property GraphicalDisplayPanel As SplitterPanel
        Get
            Return _GraphicalDisplayPanel
        End Get
    End Property
    ''' <summary>
    ''' Instance wrapper over the Shared field, so reads and writes reach every view.
    ''' </summary>
    Private Property PreviousGraphicalDisplayStatus As PreviousGraphicalDisplayStatuses
        Get
            Return _PreviousGraphicalDisplayStatus
        End Get
        Set(ByVal value As PreviousGraphicalDisplayStatuses)
            _PreviousGraphicalDisplayStatus = value
        End Set
    End Property

    Public ReadOnly Property TreeView() As VeltaNoTreeView
        Get
            Return _TreeView
        End Get
    End Property
    Private ReadOnly Property TreeViewContainer As VeltaNoContainer
        Get
            Return _TreeViewContainer
        End Get
    End Property

    Public ReadOnly Property GraphicalDisplay() As VeltaNoGraphicalDisplay
        Get
            Return _GraphicalDisplay
        End Get
    End Property

    Public ReadOnly Property GraphicalDisplayContainer() As VeltaNoContainer
        Get
            Return _GraphicalDisplayContainer
        End Get
    End Property

    Public ReadOnly Property ShowOrHideGraphicalDisplayRibbonItem() As VeltaNoRibbonItem
        Get
            Return _ShowOrHideGraphicalDisplayRibbonItem
        End Get
    End Property

    Public ReadOnly Property ShowOrHideTreeViewRibbonItem() As VeltaNoRibbonItem
        Get
            Return _ShowOrHideTreeViewRibbonItem
        End Get
    End Property

    ''' <summary>
    ''' Assigned by InitialiseShowAttributeNamesItem; ShowEmptyAttributeNames reads its Status.
    ''' </summary>
    Public Property ShowEmptyTextNamesRibbonItem() As VeltaNoRibbonItem
        Get
            Return _ShowEmptyTextNamesRibbonItem
        End Get
        Set(ByVal value As VeltaNoRibbonItem)
            _ShowEmptyTextNamesRibbonItem = value
        End Set
    End Property

    ''' <summary>
    ''' Read from the ribbon item rather than a field: True only when the item exists and is Locked,
    ''' so a missing item means False.
    ''' </summary>
    Public Property ShowEmptyAttributeNames() As Boolean
        Get
            Select Case True
                Case Me.ShowEmptyTextNamesRibbonItem Is Nothing
                    Return False
                Case Me.ShowEmptyTextNamesRibbonItem.Status = VeltaNoRibbonItem.Statuses.Locked
                    Return True
                Case Else
                    Return False
            End Select
        End Get
        Set(ByVal value As Boolean)
            ' Setting the current value does nothing. Setting True creates a standalone item when
            ' none exists yet and then locks it. Setting False only unlocks an existing item and
            ' never creates one.
            If value = Me.ShowEmptyAttributeNames Then Exit Property
            Select Case value
                Case True
                    If Me.ShowEmptyTextNamesRibbonItem Is Nothing Then
                        Me.InitialiseShowAttributeNamesItem()
                    End If
                    Me.ShowEmptyTextNamesRibbonItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.Locked
                Case False
                    If Me.ShowEmptyTextNamesRibbonItem IsNot Nothing Then Me.ShowEmptyTextNamesRibbonItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.Unlocked
            End Select
        End Set
    End Property

    Private Property Initialising As Boolean
        Get
            Return _Initialising
        End Get
        Set(ByVal value As Boolean)
            _Initialising = value
        End Set
    End Property

    ''' <summary>
    ''' Public read of the same flag that the private Initialising property sets.
    ''' </summary>
    Public ReadOnly Property ViewInitializing() As Boolean
        Get
            Return _Initialising
        End Get
    End Property

    Public ReadOnly Property ParentVeltaNoForm() As VeltaNoForm
        Get
            If Me.ParentVeltaNoUI Is Nothing Then Return Nothing
            ' DirectCast throws if the parent UI is not a VeltaNoForm.
            Return DirectCast(Me.ParentVeltaNoUI, VeltaNoForm)
        End Get
    End Property

    ''' <summary>
    ''' Tells which snap status applies
    ''' </summary>
    ''' <param name="RibbonItemsOnly">If set to true, the current drawing sequence will be not be taken into account.</param>
    ''' <returns>SnapToGrid</returns>
    ''' <remarks>If RibbonItemsOnly is set to false, items currently drawn with snap to grid forced will be enabled</remarks>
    Default Public ReadOnly Property SnapToGrid(ByVal RibbonItemsOnly As Boolean) As ElviNo.VeltaNoGraphicalElement.GridSnapStatuses
        Get
            ' Ribbon stage: the result is FreeDraw unless the parent editor form has a snap item.
            ' The grid item Locked gives Standard; otherwise the sub-grid item Locked gives
            ' SubGrid, so the grid item wins when both are locked.
            Dim Result As VeltaNoGraphicalElement.GridSnapStatuses = VeltaNoGraphicalElement.GridSnapStatuses.FreeDraw
            Dim EditorForm = Me.ParentVeltaNoEditorForm
            If EditorForm Is Nothing Then Return Result
            If Me.ParentVeltaNoEditorForm.GraphicalDisplaySnapOrUnsnapToGridRibbonItem Is Nothing Then Return Result
            Select Case True
                Case Me.ParentVeltaNoEditorForm.GraphicalDisplaySnapOrUnsnapToGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Locked
                    Result = VeltaNoGraphicalElement.GridSnapStatuses.Standard
                Case Me.ParentVeltaNoEditorForm.GraphicalDisplaySnapOrUnSnapToSubGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Locked
                    Result = VeltaNoGraphicalElement.GridSnapStatuses.SubGrid
            End Select

            ' Drawing stage, checked in order with the first match deciding. Grouping, block
            ' creation and pending connection point insertion always give Standard. Sub-schematic
            ' insertion gives Standard when objects wait to be placed, and layout insertion when
            ' the main object is forced to grid. Any other non-empty idle function keeps the
            ' ribbon result. Example: with the sub-grid item locked, no idle function, no pending
            ' paste and a selected element forced to grid, the result is Standard.
            If RibbonItemsOnly Then Return Result
            Select Case True
                Case Me.GraphicalDisplay.CurrentIdleFunction = "CreateGraphicalGrouping"
                    Return VeltaNoGraphicalElement.GridSnapStatuses.Standard
                Case Me.GraphicalDisplay.CurrentIdleFunction = "CreateGraphicalBlock"
                    Return VeltaNoGraphicalElement.GridSnapStatuses.Standard
                Case Me.GraphicalDisplay.ConnectionPointInsertionPending
                    Return VeltaNoGraphicalElement.GridSnapStatuses.Standard
                Case Me.GraphicalDisplay.CurrentIdleFunction = "InsertSystemSubSchematic"
                    If EditorForm.GraphicalObjectsToImplement.Count > 0 Then Return VeltaNoGraphicalElement.GridSnapStatuses.Standard
                    Return Result
                Case Me.GraphicalDisplay.CurrentIdleFunction = "SetLayoutInsertionPoint"
                    If Me.GraphicalDisplay.MainVeltaNoGraphicalObject IsNot Nothing AndAlso Me.GraphicalDisplay.MainVeltaNoGraphicalObject.ForcedToGrid Then Return VeltaNoGraphicalElement.GridSnapStatuses.Standard
                    Return Result
                Case Me.GraphicalDisplay.CurrentIdleFunction <> ""
                    Return Result
                ' When a paste is pending but the copied objects are not forced to grid, the
                ' selection case is not tried and the ribbon result is returned.
                Case Me.GraphicalDisplay.PasteInitialised
                    If ElviNo.VeltaNoGlobalStuff.Session.ClipBoard.AreCopiedGraphicalObjectsForcedToGrid() Then Return VeltaNoGraphicalElement.GridSnapStatuses.Standard
                Case Me.IsAnySelectedObjectForcedToGrid
                    Return VeltaNoGraphicalElement.GridSnapStatuses.Standard
            End Select
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the Shared field, so setting it on any view changes the answer of
    ''' IsActiveView on all of them.
    ''' </summary>
    Public Property ViewInAction() As VeltaNoView
        Get
            Return _ViewInAction
        End Get
        Set(ByVal value As VeltaNoView)
            _ViewInAction = value
        End Set
    End Property

    Private Property LastKeyCodePressed() As Keys
        Get
            Return _LastKeyCodePressed
        End Get
        Set(ByVal value As Keys)
            _LastKeyCodePressed = value
        End Set
    End Property

    ''' <summary>
    ''' Shown means Panel2 is not collapsed. Hiding first shows the tree panel, so the two setters
    ''' keep at least one panel visible. The early exit stops the two setters from calling each
    ''' other back and forth.
    ''' </summary>
    Public Property GraphicalDisplayShown() As Boolean Implements VeltaNoInterfaces.IVeltaNoView.GraphicalDisplayShown
        Get
            Return Not Me.Panel2Collapsed
        End Get
        Set(ByVal value As Boolean)
            If value = Me.GraphicalDisplayShown Then Exit Property
            Select Case value
                Case False
                    Me.TreeViewShown = True
                    Me.Panel2Collapsed = True
                Case True
                    Me.Panel2Collapsed = False
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Mirror of GraphicalDisplayShown: hiding the tree first makes the graphical panel shown.
    ''' </summary>
    Public Property TreeViewShown() As Boolean Implements VeltaNoInterfaces.IVeltaNoView.TreeViewShown
        Get
            Return Not Me.Panel1Collapsed
        End Get
        Set(ByVal value As Boolean)
            If value = Me.TreeViewShown Then Exit Property
            Select Case value
                Case False
                    Me.GraphicalDisplayShown = True
                    Me.Panel1Collapsed = True
                Case True
                    Me.Panel1Collapsed = False
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Picks the dark mode or standard color on each read, so the paint handlers pick up a session
    ''' mode change on the next repaint.
    ''' </summary>
    Private ReadOnly Property BackGroundColor() As Color
        Get
            ' Color.FromArgb results are never Empty, so this fill runs once per view.
            If _StandardBackGroundColor.IsEmpty OrElse _DarkModeBackGroundColor.IsEmpty Then
                _StandardBackGroundColor = Color.FromArgb(255, 78, 78, 78)
                _DarkModeBackGroundColor = Color.FromArgb(255, 220, 220, 220)
            End If
            Select Case True
                Case VeltaNoGlobalStuff.Session.DarkMode = True
                    Return _DarkModeBackGroundColor
                Case Else
                    Return _StandardBackGroundColor
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Reads a value held on VeltaNoTerminalStrip itself, so every view reports the same value.
    ''' </summary>
    Public Property HighlightUnrepresentedterminalJunctionPorts() As Boolean
        Get
            Return VeltaNoTerminalStrip.HighlightUnrepresentedTerminalConnectionPorts
        End Get
        Set(value As Boolean)
        End Set
    End Property


#End Region 'Properties

#Region "Methods"

#Region "Public"
    ''' <summary>
    ''' Toggles the graphical panel and records the new state in the Shared previous status that
    ''' later GraphicalImport views read. It zooms to fit on show, then closes the ribbon item's
    ''' function call through the session.
    ''' </summary>
    Public Sub HideOrShowGraphicalDisplay(ByVal ShowPreviewRibbonItem As VeltaNoRibbonItem, Optional ByVal FormInitialising As Boolean = False)
        Select Case Me.Panel2Collapsed
            Case True
                Me.Panel2Collapsed = False
                ' This write comes after Panel2Collapsed is cleared, so any handler raised
                ' synchronously by that change still sees the earlier status.
                Me.PreviousGraphicalDisplayStatus = PreviousGraphicalDisplayStatuses.Shown
                Me.GraphicalDisplay.ParentVeltaNoContainer.ZoomAll()
            Case False
                Me.Panel2Collapsed = True
                Me.PreviousGraphicalDisplayStatus = PreviousGraphicalDisplayStatuses.Hidden
        End Select
        Me.CloseUserFunctionCall(ShowPreviewRibbonItem.FunctionCall)
    End Sub

    ''' <summary>
    ''' Toggles only Panel1, unlike the TreeViewShown setter, which first makes the graphical panel
    ''' shown before hiding the tree. The function call is then closed through the session.
    ''' </summary>
    Public Sub HideOrShowTreeView(ByVal ShowTreeViewRibbonItem As VeltaNoRibbonItem, Optional ByVal FormInitialising As Boolean = False)
        Select Case Me.Panel1Collapsed
            Case True
                Me.Panel1Collapsed = False
            Case False
                Me.Panel1Collapsed = True
        End Select
        CloseUserFunctionCall(ShowTreeViewRibbonItem.FunctionCall)
    End Sub

    ''' <summary>
    ''' Skipped while the container is hidden.
    ''' </summary>
    Public Sub GraphicalDisplayZoomAll(Optional ByVal Gradual As Boolean = False)
        If Me.GraphicalDisplayContainer.Visible = True Then Me.GraphicalDisplayContainer.ZoomAll(Gradual)
    End Sub

    ''' <summary>
    ''' Invalidates both child controls rather than the split container itself.
    ''' </summary>
    Public Overloads Sub Invalidate() Implements VeltaNoInterfaces.IVeltaNoView.Invalidate
        Me.TreeView.Invalidate()
        Me.GraphicalDisplay.Invalidate()
    End Sub

    ''' <summary>
    ''' Closing is handed to the session's shared handler.
    ''' </summary>
    Public Sub CloseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal ForceRefresh As Boolean = False) Implements IVeltaNoMenuCaller.CloseUserFunctionCall
        VeltaNoSession.SharedCloseFunctionCall(FunctionCall)
    End Sub

    ''' <summary>
    ''' Dispatches ribbon clicks by function call name; a Nothing item or a name not listed here is
    ''' ignored.
    ''' </summary>
    Public Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False) Implements IVeltaNoMenuCaller.ExecuteFunctionCall
        If RibbonItem Is Nothing Then Exit Sub
        Select Case RibbonItem.FunctionCall
            Case "ShowOrHideGraphicalDisplay"
                HideOrShowGraphicalDisplay(RibbonItem)
            Case cstShowOrHideTreeView
                HideOrShowTreeView(RibbonItem)
            Case "Paste"
                GraphicalDisplay.InitialiseGraphicalDisplayPaste()
            Case cstSendToExplorer
                SendToExplorer()
            Case cstShowAttributeNames
                ShowOrHideEmpryAttributeNames()
        End Select

    End Sub

    ''' <summary>
    ''' Asks the root item's source object to reset its cached values before repainting. If either
    ''' link is missing the reset is skipped, but the repaint still runs.
    ''' </summary>
    Private Sub ShowOrHideEmpryAttributeNames()
        If Me.GraphicalDisplay.RootGraphicalEditorItem IsNot Nothing AndAlso Me.GraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoObject IsNot Nothing Then Me.GraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoObject.ResetCashedValues(True)
        Me.GraphicalDisplay.Refresh()
    End Sub

    ''' <summary>
    ''' Works only for a view hosted in an editor form and sitting in a tab. It detaches the view
    ''' from its tray and tab first, then hands this same view instance to a new explorer form.
    ''' </summary>
    Public Sub SendToExplorer()
        If Me.ParentVeltaNoEditorForm Is Nothing Then Exit Sub
        If Me.ParentViewTab Is Nothing Then Exit Sub
        Me.RemoveFromParentTray()
        Dim ViewExplorerForm As New GalveLix.VeltaNoExplorerForm(Me)
        ViewExplorerForm.Show()
    End Sub

    ''' <summary>
    ''' The main view is captured before anything is removed and made active again afterwards. The
    ''' tray and tab references are cleared last because every earlier step reads them. Once they
    ''' are cleared, SendToExplorer exits early on this view and IsDisplayed no longer counts the
    ''' tab.
    ''' </summary>
    Private Sub RemoveFromParentTray()
        Dim CurrentMainview = Me.ParentVeltaNoEditorForm.MainView
        Me.ParentViewTray.ViewTabTray.ActiveTab = Nothing
        Me.ParentViewTray.ViewContainer.Controls.Remove(Me)
        Me.ParentViewTray.ViewTabTray.Tabs.Remove(Me.ParentViewTab)
        Me.ParentViewTray.ParentEditorForm.SetActiveView(CurrentMainview)
        Me.ParentViewTray.ViewTabTray.ItemsTrayDelta = 0
        _ParentViewTray = Nothing
        _ParentViewTab = Nothing

    End Sub

    ''' <summary>
    ''' A new template is made when none is passed; otherwise the given template is extended with
    ''' this view's tabs and items.
    ''' </summary>
    Public Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate Implements VeltaNoInterfaces.IVeltaNoView.GetRibbonTemplate, VeltaNoInterfaces.IVeltaNoMenuCaller.GetRibbonTemplate

        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate

        ' The display's connection point item is reset on every rebuild.
        Me.GraphicalDisplay.AddConnectionPointItem = Nothing

        Dim HomeTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        Dim DisplayOptionsSection = HomeTab.GetOrCreateSection("Display")
        SetGraphicalPreviewItem(DisplayOptionsSection)

        ' ParentVeltaNoForm is used without a check, so the ribbon can be built only while this
        ' view is hosted in a VeltaNoForm.
        Me.ParentVeltaNoForm.GraphicalDisplayZoomAllRibbonItem = DisplayOptionsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.None, True, "ZoomAllIcon", VeltaNoRibbonItem.Sizes.Large, "Zoom all", Me.ParentVeltaNoForm, "ZoomAll")
        Me.ParentVeltaNoForm.GraphicalDisplayZoomAllRibbonItem.Enabled = True
        ' The zoom window item comes ready-made from the form and is only added here, while zoom
        ' all is created or fetched within this section.
        DisplayOptionsSection.AddToRibbonItems(Me.ParentVeltaNoForm.GraphicalDisplayZoomWindowRibbonItem)
        Me.ParentVeltaNoForm.GraphicalDisplayZoomWindowRibbonItem.Enabled = True

        DisplayOptionsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.None, True, "RefreshSmall", VeltaNoRibbonItem.Sizes.Large, "Refresh", Me.ParentVeltaNoForm, "Refresh")
        ' Export items follow the editor's active view in the main tray, which need not be this
        ' view. Each grid-type executed query that has rows adds a CSV export item, plus an Excel
        ' item when Excel is installed. Each item's caller is that query's first row.
        If Me.ParentVeltaNoEditorForm IsNot Nothing Then
            If Me.ParentVeltaNoEditorForm.MainEditorContainer.ViewTray.ActiveView.TreeViewShown Then
                For Each Row In Me.ParentVeltaNoEditorForm.MainEditorContainer.ViewTray.ActiveView.TreeView.RootRow.ExecutedQueries
                    If Row.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow AndAlso Row.Rows.Count > 0 Then
                        Dim ImportExportTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Import/Export")
                        ImportExportTab.MaxLargeItemsPerColumn = 1
                        Dim ExportSet = ImportExportTab.GetOrCreateSection("Export formats")
                        If ElviNo.VeltaNoExcelApplication.IsExcelInstalled Then
                            Dim ExcelItem = ExportSet.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Multiple, True, "CreateExportExcelIcon", VeltaNoRibbonItem.Sizes.Small, "Excel Export", Row.Rows(0), "CreateExcelExport", True)
                        End If
                        Dim CSVItem = ExportSet.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Multiple, True, "ExportCSV", VeltaNoRibbonItem.Sizes.Small, "CSV Export", Row.Rows(0), "CreateCSVExport", True)

                    End If
                Next

            End If
        End If
        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' Without an editor form, the item acts on this view. With an editor form but no main view, no
    ''' item is created and the field keeps any earlier value. Otherwise the item acts on the form's
    ''' main view and is locked when that view's graphical panel is shown.
    ''' </summary>
    Private Sub SetGraphicalPreviewItem(ByVal DisplayOptionsSection As VeltaNoRibbonTabSection)
        Select Case True
            Case Me.ParentVeltaNoEditorForm Is Nothing
                Me._ShowOrHideGraphicalDisplayRibbonItem = DisplayOptionsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.None, True, "ShowPreview", VeltaNoRibbonItem.Sizes.Large, "Show Preview", Me, "ShowOrHideGraphicalDisplay", False, True)
                If Not Me.Panel2Collapsed Then Me.ShowOrHideGraphicalDisplayRibbonItem.Status = VeltaNoRibbonItem.Statuses.Locked
            Case Me.ParentVeltaNoEditorForm.MainView Is Nothing
            Case Else
                Me._ShowOrHideGraphicalDisplayRibbonItem = DisplayOptionsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.None, True, "ShowPreview", VeltaNoRibbonItem.Sizes.Large, "Show Preview", Me.ParentVeltaNoEditorForm.MainView, "ShowOrHideGraphicalDisplay", False, True)
                If Not Me.ParentVeltaNoEditorForm.MainView.Panel2Collapsed Then Me._ShowOrHideGraphicalDisplayRibbonItem.Status = VeltaNoRibbonItem.Statuses.Locked
        End Select
    End Sub

    Public Function IsMainView() As Boolean
        ' A view whose tab was just removed is detached from its form but may still get a paint.
        If Me.ParentVeltaNoForm Is Nothing Then Return False
        If Me.ParentVeltaNoForm.MainView Is Me Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Expects a parent tray with an active tab; True only when that tab's view is this one.
    ''' </summary>
    Public Function IsViewTrayActiveView() As Boolean
        If Me.ParentViewTray.ViewTabTray.ActiveTab.View Is Me Then Return True
        Return False
    End Function


    ''' <summary>
    ''' True when every selected item has a graphical object as source, so an empty selection gives
    ''' True. Any exception while reading the selection gives False.
    ''' </summary>
    Private Function AreSelectedObjectsGraphicalObjects() As Boolean
        Try
            For Each UIItem In Me.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
                Dim VeltaNoGraphicalObject = TryCast(UIItem.SourceVeltaNoObject, VeltaNoGraphicalObject)
                If VeltaNoGraphicalObject Is Nothing Then Return False
            Next
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Looks only at the first selected item. Any exception while reading it gives False.
    ''' </summary>
    Private Function AreSelectedObjectsTreeViewItems() As Boolean
        Try
            Dim TheObject = TryCast(Me.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(0), VeltaNoInterfaces.IVeltaNoTreeViewItem)
            If TheObject Is Nothing Then Return False
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Hands the call to the session's shared handler and returns its result.
    ''' </summary>
    Public Function InitialiseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal SuspendRefresh As Boolean = False) As Boolean Implements IVeltaNoMenuCaller.InitialiseUserFunctionCall
        Return VeltaNoSession.SharedInitialiseFunctionCall(FunctionCall, SuspendRefresh)
    End Function

    ''' <summary>
    ''' Sets the splitter so the graphical panel matches the RealArea ratio across the view's other
    ''' dimension, but never leaves the tree panel less than half the view. Example, vertical at
    ''' 1000 by 600 with ratio 200/150 = 1.333: 600 × 1.333 = 800, and 1000 − 800 = 200. That is
    ''' below the minimum of 500, so SplitterDistance becomes 500.
    ''' </summary>
    Private Sub SizeGraphicalDisplayUponShown()
        Dim CustomZoomFactor = Me.GraphicalDisplayContainer.RealArea.Width / Me.GraphicalDisplayContainer.RealArea.Height
        Dim NewSize As Integer
        Dim MinContainerSize As Integer
        Select Case Me.Orientation
            Case Orientation.Horizontal
                NewSize = Me.Height - CInt(Me.Width / CustomZoomFactor)
                MinContainerSize = Me.Height / 2
                If NewSize < MinContainerSize Then NewSize = MinContainerSize
            Case Orientation.Vertical
                NewSize = Me.Width - CInt(Me.Height * CustomZoomFactor)
                MinContainerSize = Me.Width / 2
                If NewSize < MinContainerSize Then NewSize = MinContainerSize
        End Select
        ' Initialising is raised around the splitter change so that the tree panel SizeChanged
        ' handler, which calls this method, does not resize again in response.
        Me.Initialising = True
        Me.SplitterDistance = NewSize
        Me.Initialising = False
    End Sub

    ''' <summary>
    ''' Only a displayed view is refreshed. A tree with no root row or no source object closes the
    ''' view through its form, and an invalid source skips the graphical refresh. Any exception is
    ''' swallowed, so Refresh does not throw.
    ''' </summary>
    Public Overloads Overrides Sub Refresh()
        Try
            If Not Me.IsDisplayed Then Exit Sub
            If Me.TreeView IsNot Nothing AndAlso Me.TreeView.RootRow IsNot Nothing Then Me.TreeView.RefreshTreeView()
            If Me.TreeView.RootRow Is Nothing OrElse Me.TreeView.RootRow.SourceVeltaNoObject Is Nothing Then
                Me.ParentVeltaNoForm.CloseView(Me)
                Exit Sub
            End If
            If Not Me.TreeView.RootRow.SourceVeltaNoObject.IsValid Then Exit Sub
            If Me.GraphicalDisplay IsNot Nothing AndAlso Me.GraphicalDisplay.ParentVeltaNoContainer IsNot Nothing Then Me.GraphicalDisplay.ParentVeltaNoContainer.Refresh()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Removes from the form's selection the items drawn by this view's graphical display or tree
    ''' view. The loop runs backwards so that removing, say, index 3 of 5 does not shift items 0 to
    ''' 2, which are still to be visited.
    ''' </summary>
    Public Sub ClearFromSelectedObjects()
        If Me.ParentVeltaNoForm Is Nothing OrElse Me.ParentVeltaNoForm.SelectedVeltaNoUIItems Is Nothing Then Exit Sub
        If Me.GraphicalDisplay Is Nothing Then Exit Sub
        If Me.TreeView Is Nothing Then Exit Sub
        For ItemIndex = Me.ParentVeltaNoForm.SelectedVeltaNoUIItems.Count - 1 To 0 Step -1
            Dim CurrentItem = Me.ParentVeltaNoForm.SelectedVeltaNoUIItems(ItemIndex)
            If CurrentItem.GraphicsOwnerControl Is Me.GraphicalDisplay Or CurrentItem.GraphicsOwnerControl Is Me.TreeView Then Me.ParentVeltaNoForm.SelectedVeltaNoUIItems.Remove(CurrentItem)
        Next
    End Sub

    ''' <summary>
    ''' Scans the selection in order and stops at the first decisive item. A non-graphical item, or
    ''' one with no graphical element, gives False; a forced one gives True. So a forced item
    ''' followed by a text item gives True, the reverse order gives False, and an empty selection
    ''' gives False.
    ''' </summary>
    Private Function IsAnySelectedObjectForcedToGrid() As Boolean
        For Each UIItem In Me.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
            Dim GraphicalEditorItem = TryCast(UIItem, VeltaNoGraphicalEditorItem)
            Dim ThumbNailItem = TryCast(UIItem, VeltaNoThumbnailViewerItem)
            If GraphicalEditorItem Is Nothing And ThumbNailItem Is Nothing Then Return False
            Dim GraphicalElement As VeltaNoGraphicalElement = Nothing
            Select Case True
                Case GraphicalEditorItem IsNot Nothing
                    GraphicalElement = GraphicalEditorItem.SourceVeltaNoGraphicalElement
                Case ThumbNailItem IsNot Nothing
                    GraphicalElement = TryCast(ThumbNailItem.SourceVeltaNoObject, VeltaNoGraphicalElement)
            End Select
            Select Case True
                Case GraphicalElement Is Nothing
                    Return False
                Case GraphicalElement.ForcedToGrid
                    Return True
            End Select
        Next
        Return False
    End Function

    ''' <summary>
    ''' True only for the view last set through SetAsActiveView.
    ''' </summary>
    Public Function IsActiveView() As Boolean Implements IVeltaNoView.IsActiveView
        If Me.ViewInAction Is Me Then Return True
        Return False
    End Function

    ''' <summary>
    ''' A view counts as displayed when it is the form's main view or sits in the active tab. It
    ''' also counts when it is under an editor form and its tree view is flagged OptionTreeView.
    ''' </summary>
    Public Function IsDisplayed() As Boolean
        If Me.IsMainView Then Return True
        If Me.ParentViewTab IsNot Nothing Then
            If ParentViewTab.IsActiveTab Then Return True
        End If
        If Me.ParentVeltaNoEditorForm IsNot Nothing AndAlso Me.TreeView.OptionTreeView Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Writes the Shared field, replacing whichever view was active before.
    ''' </summary>
    Public Sub SetAsActiveView()
        ViewInAction = Me
    End Sub

    ''' <summary>
    ''' The graphical display always gets the key; the tree view also gets it only when the first
    ''' selected item is a tree view item.
    ''' </summary>
    Public Sub ReactToKeyPress(ByVal KeyCode As Keys) Implements VeltaNoInterfaces.IVeltaNoView.ReactToKeyPress
        Me.GraphicalDisplay.ReactToKeyPress(KeyCode)
        If Me.AreSelectedObjectsTreeViewItems Then Me.TreeView.TryApplyKeyPress(KeyCode)
    End Sub

    ''' <summary>
    ''' True only for a graphical block that is its own top-level parent, not a block nested in
    ''' another graphical object.
    ''' </summary>
    Private Function IsRootObjectGraphicalBlock() As Boolean
        Dim RootObjectAsGraphicalBlock = TryCast(Me.RootObject, VeltaNoGraphicalBlock)
        If RootObjectAsGraphicalBlock IsNot Nothing Then
            If RootObjectAsGraphicalBlock.TopLevelParentGraphicalObject Is RootObjectAsGraphicalBlock Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' With a section, the item is created in that ribbon section. Without one, it is a standalone
    ''' item with its short text set afterwards. Either way its caller is this view and its function
    ''' call is cstShowAttributeNames, which routes clicks back to ExecuteFunctionCall.
    ''' </summary>
    Public Sub InitialiseShowAttributeNamesItem(Optional ByVal Section As VeltaNoRibbonTabSection = Nothing)
        Select Case True
            Case Section IsNot Nothing
                Me.ShowEmptyTextNamesRibbonItem = Section.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.None, True, cstShowAttributeNames, VeltaNoRibbonItem.Sizes.Large, "Show empty attribute names", Me, cstShowAttributeNames, True, True, , , "Show empty attributes")
            Case Else
                Me.ShowEmptyTextNamesRibbonItem = New VeltaNoRibbonItem(Nothing, VeltaNoRibbonItem.MulipleCallersStatuses.None, True, cstShowAttributeNames, VeltaNoRibbonItem.Sizes.Large, "Show empty attribute names", Me, cstShowAttributeNames, True, , True, "")
                Me.ShowEmptyTextNamesRibbonItem.ItemShortText = "Show empty attributes"
        End Select
    End Sub

    ''' <summary>
    ''' Stores the snap status from the ribbon items only, ignoring any drawing in progress; without
    ''' a parent form this is FreeDraw. Grid display is stored as 1 for grid, 2 for sub-grid and 0
    ''' for neither, and the grid wins if both are on.
    ''' </summary>
    Public Sub SaveGridStatuses()
        VeltaNoGlobalStuff.Session.DefaultSnapStatus = Me.SnapToGrid(True)
        If Me.ParentVeltaNoForm Is Nothing Then Exit Sub
        Select Case True
            Case Me.ParentVeltaNoForm.ShowGrid = True
                VeltaNoGlobalStuff.Session.DefaultGridDisplay = 1
            Case Me.ParentVeltaNoForm.ShowSubGrid = True
                VeltaNoGlobalStuff.Session.DefaultGridDisplay = 2
            Case Else
                VeltaNoGlobalStuff.Session.DefaultGridDisplay = 0
        End Select
    End Sub

#End Region 'Public

    ''' <summary>
    ''' Freezes drawing only for the parts that are shown. ThawGalveLixDisplay checks the same
    ''' flags, so the two calls match only if no panel is shown or hidden between them.
    ''' </summary>
    Public Sub FreezeGalveLixDisplay()
        If Me.GraphicalDisplayShown Then Me.GraphicalDisplay.FreezeControlDrawing()
        If Me.TreeViewShown Then Me.TreeView.FreezeControlDrawing()
    End Sub

    Public Sub ThawGalveLixDisplay()
        If Me.GraphicalDisplayShown Then Me.GraphicalDisplay.ThawControlDrawing()
        If Me.TreeViewShown Then Me.TreeView.ThawControlDrawing()
    End Sub

#End Region 'Methods

#Region "Event handlers"
    ''' <summary>
    ''' Panel1's size changes when Panel2 is collapsed or expanded or when the splitter moves. This
    ''' handler makes the graphical preview item and the form's zoom and grid items follow the
    ''' graphical panel's state. It exits while the preview item has not been created, and any
    ''' exception is swallowed.
    ''' </summary>
    Private Sub _TreeViewPanel_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _TreeViewPanel.SizeChanged
        Try
            If Me.ShowOrHideGraphicalDisplayRibbonItem Is Nothing Then Exit Sub
            If Me.Panel2Collapsed Then
                Me.ShowOrHideGraphicalDisplayRibbonItem.Status = VeltaNoRibbonItem.Statuses.Unlocked
                If Me.ParentVeltaNoForm.GraphicalDisplayShowOrHideGridRibbonItem IsNot Nothing Then Me.ParentVeltaNoForm.GraphicalDisplayShowOrHideGridRibbonItem.Enabled = False
            Else
                ' Not binds tighter than And, so this reads CBool(status) And (Not Initialising).
                ' Shown is 0 and Hidden is 1, so the resize and zoom run only when the stored
                ' status is Hidden and the view is not initialising.
                If CBool(Me.PreviousGraphicalDisplayStatus) And Not Me.Initialising Then
                    Me.SizeGraphicalDisplayUponShown()
                    Me.GraphicalDisplay.ParentVeltaNoContainer.ZoomAll()
                End If
                Me.ShowOrHideGraphicalDisplayRibbonItem.Status = VeltaNoRibbonItem.Statuses.Locked
                Me.ParentVeltaNoForm.GraphicalDisplayZoomAllRibbonItem.Enabled = True
                Me.ParentVeltaNoForm.GraphicalDisplayZoomWindowRibbonItem.Enabled = True
                Me.ParentVeltaNoForm.GraphicalDisplayZoomWindowRibbonItem.Status = VeltaNoRibbonItem.Statuses.Unlocked
                If Me.ParentVeltaNoForm.GraphicalDisplayShowOrHideGridRibbonItem IsNot Nothing Then Me.ParentVeltaNoForm.GraphicalDisplayShowOrHideGridRibbonItem.Enabled = True
                ' Keeps roughly 250 pixels for the graphical panel when side by side and 150 when
                ' stacked. For example, a vertical view 1000 wide with the splitter at 900 has the
                ' splitter moved back to 750.
                Select Case Me.Orientation
                    Case Orientation.Vertical
                        If Me.SplitterDistance > Me.Width - 250 Then Me.SplitterDistance = Me.Width - 250
                    Case Else
                        If Me.SplitterDistance > Me.Height - 150 Then Me.SplitterDistance = Me.Height - 150
                End Select
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the tree item's status in step with Panel1, Unlocked when collapsed and Locked when
    ''' shown; exits while no such item exists.
    ''' </summary>
    Private Sub _GraphicalDisplayPanel_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _GraphicalDisplayPanel.SizeChanged
        If Me.ShowOrHideTreeViewRibbonItem Is Nothing Then Exit Sub
        Select Case Me.Panel1Collapsed
            Case True
                Me.ShowOrHideTreeViewRibbonItem.Status = VeltaNoRibbonItem.Statuses.Unlocked
            Case False
                Me.ShowOrHideTreeViewRibbonItem.Status = VeltaNoRibbonItem.Statuses.Locked
        End Select
    End Sub

    ''' <summary>
    ''' Drops the root object reference and disposes both child controls along with the view.
    ''' </summary>
    Private Sub VeltaNoView_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        _RootObject = Nothing
        Me.TreeView.Dispose()
        Me.GraphicalDisplay.Dispose()
    End Sub

    ''' <summary>
    ''' Focus on the split container is passed straight to the parent form.
    ''' </summary>
    Private Sub VeltaNoView_GotFocus(sender As Object, e As System.EventArgs) Handles Me.GotFocus
        If Me.ParentVeltaNoForm IsNot Nothing Then Me.ParentVeltaNoForm.Focus()
    End Sub

    ''' <summary>
    ''' The three paint handlers apply BackGroundColor lazily, so a dark mode change reaches the
    ''' view and each panel the next time it repaints. The comparison avoids setting the color on
    ''' every paint.
    ''' </summary>
    Private Sub VeltaNoView_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        If Me.BackColor <> Me.BackGroundColor Then Me.BackColor = Me.BackGroundColor
    End Sub

    Private Sub _GraphicalDisplayPanel_Paint(sender As Object, e As PaintEventArgs) Handles _GraphicalDisplayPanel.Paint
        If Me.GraphicalDisplayPanel.BackColor <> Me.BackGroundColor Then Me.GraphicalDisplayPanel.BackColor = Me.BackGroundColor
    End Sub

    Private Sub _TreeViewPanel_Paint(sender As Object, e As PaintEventArgs) Handles _TreeViewPanel.Paint
        If Me.TreeViewPanel.BackColor <> Me.BackGroundColor Then Me.TreeViewPanel.BackColor = Me.BackGroundColor
    End Sub
#End Region 'Event handlers

    ''' <summary>
    ''' Shown is 0 and Hidden is 1. The tree panel SizeChanged handler converts this value to
    ''' Boolean, so the order of the members matters.
    ''' </summary>
    Private Enum PreviousGraphicalDisplayStatuses
        Shown
        Hidden
    End Enum
End Class
