Imports ElviNo
Imports ElviNo.SkyCadGlobalStuff
Imports ElviNo.SkyCadInterfaces
Imports RalraRia
Imports InputDialogLibrary

Partial Public MustInherit Class SkyCadForm
    Implements ISkyCadMenuCaller
    Implements ISkyCadUI

    ''' <summary>
    ''' Builds the form chrome, registers the form with the session and creates two ribbon items
    ''' that call back into this form. Initialising stays True until the end, for code that must
    ''' tell construction apart from later changes.
    ''' </summary>
    Public Sub New(CurrentSession As SkyCadSession)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _Initialising = True
        ' The shortcut overlay is created hidden; Refresh shows it while the keyboard-shortcut
        ' ribbon item is selected.
        _DarkScreen = New Label()
        DarkScreen.BackColor = Color.FromArgb(255, 78, 78, 78)
        DarkScreen.AutoSize = False
        DarkScreen.Font = New Font("Arial", 25)
        DarkScreen.ForeColor = Color.FromArgb(255, 180, 180, 180)
        DarkScreen.TextAlign = ContentAlignment.MiddleCenter
        DarkScreen.Text = "Select the button for which you want a keyboard shortcut." & vbNewLine & vbNewLine & "Alternatively, to learn about an existing keyboard shortcut, press it now."
        Me.Controls.Add(DarkScreen)
        DarkScreen.Visible = False


        ' Lookups such as GetOpenedEditor and GetUIStatsForWorkObject walk OpenedUIs, so the
        ' form can be found from here on.
        SkyCadGlobalStuff.Session.OpenedUIs.Add(Me)

        ' Scaling switches from the designer's font mode to DPI.
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.Dpi
        LoadUIIcons()
        Me.MinimumSize = New Size(500, 300)
        Me.BackColor = Color.FromArgb(255, 78, 78, 78)
        ' Windows Forms lays out docked controls from the back of the z-order forward. The
        ' thin paddings therefore take their edges first, and MainContainer, brought to the
        ' front last, fills what remains.
        Me.Controls.Add(LeftPadding)
        LeftPadding.BackColor = Color.FromArgb(255, 78, 78, 78)
        LeftPadding.Dock = System.Windows.Forms.DockStyle.Left
        LeftPadding.Width = 2
        LeftPadding.BringToFront()
        Me.Controls.Add(RightPadding)
        RightPadding.BackColor = Color.FromArgb(255, 78, 78, 78)
        RightPadding.Dock = System.Windows.Forms.DockStyle.Right
        RightPadding.Width = 1
        RightPadding.BringToFront()
        Me.Controls.Add(BottomPadding)
        BottomPadding.BackColor = Color.FromArgb(255, 78, 78, 78)
        BottomPadding.Dock = System.Windows.Forms.DockStyle.Bottom
        BottomPadding.Height = 1
        BottomPadding.BringToFront()
        Me.Controls.Add(MainContainer)
        MainContainer.BackColor = Me.BackColor
        MainContainer.Dock = System.Windows.Forms.DockStyle.Fill
        MainContainer.BringToFront()
        ' The ribbon sits inside MainContainer, not directly on the form.
        MainContainer.Controls.Add(FormRibbon)
        ' KeyPreview lets this form's key handlers see keys before the focused control does,
        ' which shortcut handling depends on.
        Me.KeyPreview = True
        Me.Icon = My.Resources.SkyCadLogoIconFilled

        ' Both items name this form as caller, so their clicks return to ExecuteFunctionCall
        ' as "HighlightPerOption" and "ZoomWindow".
        OptionHighlightRibbonItem = New SkyCadRibbonItem(Nothing, SkyCadRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "HighlightOptions", SkyCadRibbonItem.Sizes.Large, "Highlight selected options", Me, "HighlightPerOption", True, Nothing, True)

        GraphicalDisplayZoomWindowRibbonItem = New SkyCadRibbonItem(Nothing, SkyCadRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "ZoomWindow", SkyCadRibbonItem.Sizes.Small, "Zoom window", Me, "ZoomWindow", False, Nothing, True)

        _Initialising = False
    End Sub

#Region "Control drawing variables"
    Private WithEvents _TitleBar As New SkyCadFormTitleBar
    Public ReadOnly Property TitleBar As SkyCadFormTitleBar
        Get
            Return _TitleBar
        End Get
    End Property
    Private _OldFormLocation As Point
    Public Property OldFormLocation As Point
        Get
            Return _OldFormLocation
        End Get
        Set(value As Point)
            _OldFormLocation = value
        End Set
    End Property
    Private _MouseButtonDown As MouseButtons = MouseButtons.None
    Private Property MouseButtonDown As MouseButtons
        Get
            Return _MouseButtonDown
        End Get
        Set(value As MouseButtons)
            _MouseButtonDown = value
        End Set
    End Property
    Private _OldMouseLocation As Point
    Private Property OldMouseLocation As Point
        Get
            Return _OldMouseLocation
        End Get
        Set(value As Point)
            _OldMouseLocation = value
        End Set
    End Property
    Private _ResizeFromLeft As Boolean
    Private Property ResizeFromLeft As Boolean
        Get
            Return _ResizeFromLeft
        End Get
        Set(value As Boolean)
            _ResizeFromLeft = value
        End Set
    End Property
    Private _LeftPadding As New PictureBox
    Public ReadOnly Property LeftPadding As PictureBox
        Get
            Return _LeftPadding
        End Get
    End Property
    Private _RightPadding As New PictureBox
    Public ReadOnly Property RightPadding As PictureBox
        Get
            Return _RightPadding
        End Get
    End Property
    Private _BottomPadding As New PictureBox
    Public ReadOnly Property BottomPadding As PictureBox
        Get
            Return _BottomPadding
        End Get
    End Property
    Private _TopPadding As New PictureBox
    Public ReadOnly Property TopPadding As PictureBox
        Get
            Return _TopPadding
        End Get
    End Property
    Private _MainContainer As New PictureBox
    Public ReadOnly Property MainContainer As PictureBox
        Get
            Return _MainContainer
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Form display text
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            MyBase.Text = Value
            ' Covers a Text assignment that arrives before the field initialiser has given
            ' _TitleBar its value.
            If TitleBar IsNot Nothing Then
                TitleBar.FormText.Text = Value
            End If
        End Set
    End Property

    Private _FormRibbon As SkyCadRibbon
    Public ReadOnly Property FormRibbon As SkyCadRibbon
        Get
            ' Created on first access, so FormRibbon is never Nothing once read.
            If _FormRibbon Is Nothing Then
                _FormRibbon = New SkyCadRibbon
            End If
            Return _FormRibbon
        End Get
    End Property

#Region "Interface functions"
#Region "Properties"
    ''' <summary>
    ''' Exposes the base window handle through the interface. Reading it creates the handle if
    ''' it does not exist yet.
    ''' </summary>
    Public Shadows ReadOnly Property Handle As IntPtr Implements ISkyCadUI.Handle
        Get
            Return MyBase.Handle
        End Get
    End Property
    Private _SelectedSkyCadIUItems As New SkyCadSelectedUIItemList
    Public ReadOnly Property SelectedSkyCadUIItems As SkyCadSelectedUIItemList Implements ISkyCadUI.SelectedSkyCadUIItems
        Get
            Return _SelectedSkyCadIUItems
        End Get
    End Property
    Private _ActiveView As ISkyCadView
    Public ReadOnly Property ActiveView As ISkyCadView Implements ISkyCadUI.ActiveView
        Get


            ' A view that has lost its parent UI is replaced by MainView, so callers never get
            ' a detached view. Nothing stays Nothing.
            If _ActiveView Is Nothing Then
                Return Nothing
            Else
                If _ActiveView.ParentSkyCadUI Is Nothing Then
                    Return MainView
                Else
                    Return _ActiveView
                End If
            End If

        End Get
    End Property
    Public ReadOnly Property HasFocus As Boolean Implements ISkyCadUI.HasFocus
        Get
            Return ContainsFocus
        End Get
    End Property
    Private _AlternativeSelectedItem As ISkyCadUIItem
    ''' <summary>
    ''' The fallback selection used once the real selection empties. A stored item is returned
    ''' only while its object is valid. A stored item with no object gives the main tree's root
    ''' row at once. An invalid one gives that root only if the root is valid, otherwise
    ''' Nothing. MainView must be set before this is read.
    ''' </summary>
    Protected Property AlternativeSelectedItem As ISkyCadUIItem
        Get
            If _AlternativeSelectedItem Is Nothing Then
                If MainView.TreeView.RootRow.SourceSkyCadObject.IsValid Then
                    Return MainView.TreeView.RootRow
                Else
                    Return Nothing
                End If
            Else
                If _AlternativeSelectedItem.SourceSkyCadObject Is Nothing Then
                    Return MainView.TreeView.RootRow
                ElseIf _AlternativeSelectedItem.SourceSkyCadObject.IsValid = False Then

                    If MainView.TreeView.RootRow.SourceSkyCadObject.IsValid Then
                        Return MainView.TreeView.RootRow
                    Else
                        Return Nothing
                    End If
                Else

                    Return _AlternativeSelectedItem
                End If
            End If

        End Get
        Set(value As ISkyCadUIItem)
            _AlternativeSelectedItem = value
        End Set
    End Property
    Public Property ShowGrid As Boolean Implements ISkyCadUI.ShowGrid
        Get
            If GraphicalDisplayShowOrHideGridRibbonItem Is Nothing Then
                Return False
            Else
                ' Grid visibility lives in the ribbon item's status rather than in a field;
                ' with no item, the grid counts as hidden.
                Select Case GraphicalDisplayShowOrHideGridRibbonItem.Status
                    Case SkyCadRibbonItem.Statuses.Selected
                        Return True
                    Case Else
                        Return False
                End Select
            End If
        End Get
        Set(value As Boolean)
            If GraphicalDisplayShowOrHideGridRibbonItem Is Nothing Then Exit Property
            ' Setting the current value does nothing, so no repaint happens.
            If value = ShowGrid Then Exit Property
            Select Case value
                Case True

                    GraphicalDisplayShowOrHideGridRibbonItem.Status = SkyCadRibbonItem.Statuses.Selected
                    GraphicalDisplayShowOrHideGridRibbonItem.ItemText = "Hide grid"
                Case False
                    GraphicalDisplayShowOrHideGridRibbonItem.Status = SkyCadRibbonItem.Statuses.Unselected
                    GraphicalDisplayShowOrHideGridRibbonItem.ItemText = "Show grid"
            End Select
            Refresh()
        End Set
    End Property

    Public Property GraphicalDisplayShowOrHideGridRibbonItem As SkyCadRibbonItem Implements ISkyCadUI.GraphicalDisplayShowOrHideGridRibbonItem
    Public Property ShowSubGrid As Boolean Implements ISkyCadUI.ShowSubGrid
        Get
            If GraphicalDisplayShowOrHideSubGridRibbonItem Is Nothing Then
                Return False
            Else
                Select Case GraphicalDisplayShowOrHideSubGridRibbonItem.Status
                    Case SkyCadRibbonItem.Statuses.Selected
                        Return True
                    Case Else
                        Return False
                End Select
            End If
        End Get
        Set(value As Boolean)
            If GraphicalDisplayShowOrHideSubGridRibbonItem Is Nothing Then Exit Property
            If value = ShowSubGrid Then Exit Property
            Select Case value
                Case True

                    GraphicalDisplayShowOrHideSubGridRibbonItem.Status = SkyCadRibbonItem.Statuses.Selected
                    GraphicalDisplayShowOrHideSubGridRibbonItem.ItemText = "Hide Sub-grid"
                Case False
                    GraphicalDisplayShowOrHideSubGridRibbonItem.Status = SkyCadRibbonItem.Statuses.Unselected
                    GraphicalDisplayShowOrHideSubGridRibbonItem.ItemText = "Show Sub-grid"
            End Select
            Refresh()
        End Set
    End Property
    Private _GraphicalDisplayShowOrHideSubGridRibbonItem As SkyCadRibbonItem
    Public Property GraphicalDisplayShowOrHideSubGridRibbonItem As SkyCadRibbonItem
        Get
            Return _GraphicalDisplayShowOrHideSubGridRibbonItem
        End Get
        Set(value As SkyCadRibbonItem)
            _GraphicalDisplayShowOrHideSubGridRibbonItem = value
        End Set
    End Property
    Private _SelectionAreaInProcess As Boolean = False

    ''' <summary>
    ''' Session-wide refresh stays suspended for as long as a selection area is in progress and
    ''' resumes when it is cleared.
    ''' </summary>
    Public Property SelectionAreaInProcess As Boolean
        Get
            Return _SelectionAreaInProcess
        End Get
        Set(Value As Boolean)
            _SelectionAreaInProcess = Value
            If SelectionAreaInProcess Then
                SkyCadGlobalStuff.Session.SuspendRefresh = True
            Else
                SkyCadGlobalStuff.Session.SuspendRefresh = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' Integer key codes currently held. KeyDown adds them, KeyUp removes them, and Escape,
    ''' SetToIdle and ClearPressedKeys clear the set.
    ''' </summary>
    Private ReadOnly _PressedKeys As New HashSet(Of Integer)

    Private ReadOnly Property PressedKeys As HashSet(Of Integer)
        Get
            Return _PressedKeys
        End Get
    End Property
    Private _MainView As SkyCadView


    Public Property MainView As SkyCadView
        Get
            Return _MainView
        End Get
        Set(value As SkyCadView)
            _MainView = value
        End Set
    End Property

    Public Overridable ReadOnly Property Modal As Boolean Implements ISkyCadUI.Modal
        Get
            Return MyBase.Modal
        End Get
    End Property
    ''' <summary>
    ''' The set is chosen at each read, so a dark mode switch applies from the next lookup on.
    ''' </summary>
    Public Shared ReadOnly Property UIIcons As Dictionary(Of String, Image)
        Get
            If SkyCadGlobalStuff.Session.DarkMode = True Then
                Return _DarkModeUIIcons
            Else
                Return _StandardUIIcons
            End If
        End Get
    End Property

    Public Shared ReadOnly Property StandardModeUIIcons As Dictionary(Of String, Image)
        Get
            Return _StandardUIIcons
        End Get
    End Property

    Public ReadOnly Property SkyCadResourcesIcons() As Dictionary(Of String, Image) Implements ISkyCadUI.SkyCadResourcesIcons
        Get
            Return UIIcons
        End Get
    End Property

    Private _ShowConnectionPointRibbonItem As SkyCadRibbonItem
    Public Property ShowConnectionPointRibbonItem As SkyCadRibbonItem Implements ISkyCadUI.ShowConnectionPointRibbonItem
        Get
            Return _ShowConnectionPointRibbonItem
        End Get
        Set(value As SkyCadRibbonItem)
            _ShowConnectionPointRibbonItem = value
        End Set
    End Property
    Private _ZoomWindowEnabled As Boolean = False

    Public Property ZoomWindowEnabled As Boolean Implements ISkyCadUI.ZoomWindowEnabled
        Get
            Return _ZoomWindowEnabled
        End Get
        Set(value As Boolean)
            _ZoomWindowEnabled = value
        End Set
    End Property

    Private _GraphicalDisplayZoomAllRibbonItem As SkyCadRibbonItem
    Public Property GraphicalDisplayZoomAllRibbonItem As SkyCadRibbonItem Implements ISkyCadUI.GraphicalDisplayZoomAllRibbonItem
        Get
            Return _GraphicalDisplayZoomAllRibbonItem
        End Get
        Set(value As SkyCadRibbonItem)
            _GraphicalDisplayZoomAllRibbonItem = value
        End Set
    End Property

    Private _GraphicalDisplayZoomWindowRibbonItem As SkyCadRibbonItem
    Public Property GraphicalDisplayZoomWindowRibbonItem As SkyCadRibbonItem Implements ISkyCadUI.GraphicalDisplayZoomWindowRibbonItem
        Get
            Return _GraphicalDisplayZoomWindowRibbonItem
        End Get
        Set(value As SkyCadRibbonItem)
            _GraphicalDisplayZoomWindowRibbonItem = value
        End Set
    End Property

    Private _OptionHighlightRibbonItem As SkyCadRibbonItem

    Public Property OptionHighlightRibbonItem As SkyCadRibbonItem Implements ISkyCadUI.OptionHighlightRibbonItem
        Get
            Return _OptionHighlightRibbonItem
        End Get
        Set(value As SkyCadRibbonItem)
            _OptionHighlightRibbonItem = value
        End Set
    End Property

    ''' <summary>
    ''' Taken from the first opened editor form; an empty dictionary when there is none.
    ''' </summary>
    Public Overridable ReadOnly Property DefaultTitleBlocks(SheetClass As SkyCadClass) As SkyCadDictionary Implements ISkyCadUI.DefaultTitleBlocks
        Get
            Dim ReturnDictionary As New SkyCadDictionary


            Dim ReferenceEditor As SkyCadEditorForm = TryCast(GetOpenedEditor(), SkyCadEditorForm)


            If ReferenceEditor IsNot Nothing Then
                ReturnDictionary = ReferenceEditor.DefaultTitleBlocks(SheetClass)
            End If

            Return ReturnDictionary
        End Get
    End Property
    Private _ActiveDrawingObjectRibbonItem As SkyCadRibbonItem

    Public Property ActiveDrawingObjectRibbonItem As SkyCadRibbonItem Implements ISkyCadUI.ActiveDrawingObjectRibbonItem
        Get
            Return _ActiveDrawingObjectRibbonItem
        End Get
        Set(value As SkyCadRibbonItem)
            _ActiveDrawingObjectRibbonItem = value
        End Set
    End Property
    Private _UserActionInProcess As Boolean

    Public Overridable Property UserActionInProcess As Boolean Implements ISkyCadUI.UserActionInProcess
        Get
            Return _UserActionInProcess
        End Get
        Set(value As Boolean)
            _UserActionInProcess = value
        End Set
    End Property
    Private _ElasticStartPoint As SkyCadElasticStartPoint

    Public Property ElasticStartPoint As SkyCadElasticStartPoint Implements ISkyCadUI.ElasticStartPoint
        Get
            Return _ElasticStartPoint
        End Get
        Set(value As SkyCadElasticStartPoint)
            _ElasticStartPoint = value
        End Set
    End Property

    Protected WithEvents _Statusbar As New SkyCadStatusBar
    Public Overridable ReadOnly Property Statusbar As SkyCadStatusBar Implements ISkyCadUI.Statusbar
        Get
            Return _Statusbar
        End Get
    End Property
    ''' <summary>
    ''' Highlighting counts as on only while the highlight ribbon item is Selected.
    ''' </summary>
    Public ReadOnly Property OptionsHighlighted As Boolean Implements ISkyCadUI.OptionsHighlighted
        Get

            If OptionHighlightRibbonItem Is Nothing Then
                Return False
            Else
                Select Case OptionHighlightRibbonItem.Status
                    Case SkyCadRibbonItem.Statuses.Selected
                        Return True
                    Case Else
                        Return False
                End Select
            End If
        End Get
    End Property
    ''' <summary>
    ''' Filled by SetHighlightPerOption, with one entry per selected option or revision.
    ''' </summary>
    Private _ObjectsPerOptionOrRevision As New Dictionary(Of SkyCadObject, SkyCadDictionary)

    Public ReadOnly Property ObjectsPerOptionOrRevision As Dictionary(Of SkyCadObject, SkyCadDictionary)
        Get
            Return _ObjectsPerOptionOrRevision
        End Get
    End Property
    Private _SourceNavigationObject As SkyCadWorkObject

    Public Property SourceNavigationObject As SkyCadWorkObject Implements ISkyCadUI.SourceNavigationObject
        Get
            Return _SourceNavigationObject
        End Get
        Set(value As SkyCadWorkObject)
            _SourceNavigationObject = value
        End Set
    End Property
    Private _DisplayLargeCursorCrossItem As SkyCadRibbonItem

    Protected Property DisplayLargeCursorCrossItem As SkyCadRibbonItem
        Get
            Return _DisplayLargeCursorCrossItem
        End Get
        Set(value As SkyCadRibbonItem)
            _DisplayLargeCursorCrossItem = value
        End Set
    End Property
    Public ReadOnly Property DisplayLargeCursorCross As Boolean Implements ISkyCadUI.DisplayLargeCursorCross
        Get
            If DisplayLargeCursorCrossItem Is Nothing Then
                Return False
            Else
                Select Case DisplayLargeCursorCrossItem.Status
                    Case SkyCadRibbonItem.Statuses.Selected
                        Return True
                    Case Else
                        Return False
                End Select
            End If
        End Get
    End Property
    Private _ControlUnderMouse As ISkyCadScrollableControl

    Public Property ControlUnderMouse As ISkyCadScrollableControl Implements ISkyCadUI.ControlUnderMouse
        Get
            Return _ControlUnderMouse
        End Get
        Set(value As ISkyCadScrollableControl)
            _ControlUnderMouse = value
        End Set
    End Property
    Public Overridable ReadOnly Property LibraryEditor As ISkyCadLibraryEditor Implements ISkyCadUI.LibraryEditor
        Get
            Return Nothing
        End Get
    End Property
    Private _Initialising As Boolean = False

    Public ReadOnly Property Initialising As Boolean
        Get
            Return _Initialising
        End Get
    End Property

    Private Shared _CustomColors As Integer()

    Public Shared Property CustomColors As Integer()
        Get
            Return _CustomColors
        End Get
        Set(value As Integer())
            _CustomColors = value
        End Set
    End Property


    Private _CancelSelectionOnDoubleClick As Boolean = False
    ''' <summary>
    ''' In case where an object is selected through double click action, subsequently displayed UIs should cancel selection with double click
    ''' </summary>
    Public Property CancelSelectOnDoubleClick As Boolean
        Get
            Return _CancelSelectionOnDoubleClick
        End Get
        Set(value As Boolean)
            _CancelSelectionOnDoubleClick = value
        End Set
    End Property

    Public ReadOnly Property ToolTipShown As Boolean Implements ISkyCadUI.ToolTipShown
        Get
            Return SkyCadToolTipViewer.ToolTipWindowShown
        End Get
    End Property

#End Region
#End Region

#Region "Function related to functionCall and ribbon commands"


    ''' <summary>
    ''' Runs a ribbon command by its FunctionCall string. Each case string must match exactly
    ''' the function call registered for the item in GetRibbonTemplate or the constructor,
    ''' otherwise the click does nothing. Most commands are wrapped in
    ''' InitialiseUserFunctionCall and CloseUserFunctionCall. Where the initialise result is
    ''' tested, False skips both the work and the close.
    ''' </summary>
    Public Overridable Sub ExecuteFunctionCall(RibbonItem As SkyCadRibbonItem, Optional MultiItems As Boolean = False) Implements ISkyCadUI.ExecuteFunctionCall, ISkyCadMenuCaller.ExecuteFunctionCall
        Select Case RibbonItem.FunctionCall
            Case "ZoomAll"

                ZoomAll()

            Case "ZoomWindow"
                ' The call under this name is closed before ZoomWindow runs.
                SkyCadGlobalStuff.Session.CloseUserFunctionCall(RibbonItem.FunctionCall)
                ZoomWindow(RibbonItem)

            Case "HighlightPerOption"
                If InitialiseUserFunctionCall("HighlightPerOption") = True Then
                    SetHighlightPerOption()
                    CloseUserFunctionCall("HighlightPerOption")
                Else
                    ' When the call cannot start, the toggle goes back to unselected so the
                    ' ribbon does not show highlighting as on.
                    RibbonItem.Status = SkyCadRibbonItem.Statuses.Unselected
                End If

            Case "Refresh"
                FormRefresh()
            Case cstGroupConnectionPoints

                InitialiseUserFunctionCall(cstGroupConnectionPoints)
                GroupConnectionPoints()
                CloseUserFunctionCall(cstGroupConnectionPoints)

            Case cstCreateNOContact

                InitialiseUserFunctionCall(cstCreateNOContact)
                GroupConnectionPoints("NO")
                CloseUserFunctionCall(cstCreateNOContact)

            Case cstCreateNCContact

                InitialiseUserFunctionCall(cstCreateNCContact)
                GroupConnectionPoints("NC")
                CloseUserFunctionCall(cstCreateNCContact)

            Case cstCreatePWRNOContact

                InitialiseUserFunctionCall(cstCreatePWRNOContact)
                GroupConnectionPoints("PWR - NO")
                CloseUserFunctionCall(cstCreatePWRNOContact)
            Case "CreateComponentClass"
                InitialiseUserFunctionCall("CreateComponentClass")
                CreateComponentClass()
                CloseUserFunctionCall("CreateComponentClass")

            ' Keep this case text exactly as spelt: the Freeze ID ribbon item in
            ' GetRibbonTemplate registers the same text.
            Case "FreezeTasg"
                InitialiseUserFunctionCall("FreezeTasg", True)
                FreezeTagsForSelectedItems(True)
                CloseUserFunctionCall("FreezeTasg")

            Case "ThawTags"
                InitialiseUserFunctionCall("ThawTags", True)
                FreezeTagsForSelectedItems(False)
                CloseUserFunctionCall("ThawTags")

            Case "MergeTerminals"
                If InitialiseUserFunctionCall("MergeTerminals", True) Then
                    MergeSelectedTerminals()
                    CloseUserFunctionCall("MergeTerminals")
                End If

            Case "UnstackTerminals"
                If InitialiseUserFunctionCall("ThawTags", True) Then
                    UnstackSelectedTerminals()
                    CloseUserFunctionCall("ThawTags")
                End If

            Case "GroupStackTerminals"
                If InitialiseUserFunctionCall("GroupStackTerminals", True) Then
                    GroupStackTerminals()
                    CloseUserFunctionCall("GroupStackTerminals", True)
                End If

            Case "AssignToTerminalStrip"
                If InitialiseUserFunctionCall("AssignToTerminalStrip", True) Then
                    AssignToTerminalStrip()
                    CloseUserFunctionCall("AssignToTerminalStrip", True)
                End If

            Case "AssignToConnector"
                If InitialiseUserFunctionCall("AssignToConnector", True) Then
                    AssignToConnector()
                    CloseUserFunctionCall("AssignToConnector", True)
                End If

            Case "BridgeJunctionsWithSameNet"
                InitialiseUserFunctionCall("BridgeJunctionsWithSameNet", True)
                BridgeTerminalWithSameNetOnTerminalStrip()
                CloseUserFunctionCall("BridgeJunctionsWithSameNet")

            ' A literal string, not a constant; the wire-number sort item in GetRibbonTemplate
            ' registers this same literal.
            Case "cstSortTerminalsByWireNumber"
                InitialiseUserFunctionCall("cstSortTerminalsByWireNumber", True)
                SortTerminalsByWireNumber()
                CloseUserFunctionCall("cstSortTerminalsByWireNumber")

            Case "SortAccordingToSideAItems"
                InitialiseUserFunctionCall("SortAccordingToSideAItems", True)
                SortTerminalsByConnectedItems(SkyCadTerminalStrip.Sides.SideA)
                CloseUserFunctionCall("SortAccordingToSideAItems")

            Case "SortAccordingToSideBItems"
                InitialiseUserFunctionCall("SortAccordingToSideBItems", True)
                SortTerminalsByConnectedItems(SkyCadTerminalStrip.Sides.SideB)
                CloseUserFunctionCall("SortAccordingToSideBItems")

            Case "ResolveConnectedToOnTerminals"
                InitialiseUserFunctionCall("ResolveConnectedToOnTerminals", True)
                ResolveTerminalsConnectedTo()
                CloseUserFunctionCall("ResolveConnectedToOnTerminals")

            Case "TransferInTwistedGroup"
                If InitialiseUserFunctionCall("TransferInTwistedGroup", True) Then
                    TransferSelectedCableWiresInTwistedGroup()
                    CloseUserFunctionCall("TransferInTwistedGroup")
                End If

            Case "AddSleeving"
                If InitialiseUserFunctionCall("AddSleeving", True) Then
                    AddSleevingToSelectedHarnessBranches()
                    CloseUserFunctionCall("AddSleeving")
                End If


            Case cstOpenFile

                OpenFileFromFileProperty()

            Case "DefineKeyBoardShortCut"
                ' Only a repaint. Refresh shows the shortcut overlay while this item is
                ' selected and hides it once the item is not.
                Refresh()

            Case "cstAssignExistingIOs"
                If InitialiseUserFunctionCall("cstAssignExistingIOs") Then
                    AssignIOsToDevice()
                    CloseUserFunctionCall("cstAssignExistingIOs", True)
                End If

            Case "SelectedWorkObjectsRenumbering"
                If InitialiseUserFunctionCall("SelectedWorkObjectsRenumbering", True) Then
                    RenumberSelectedWorkObjects()
                    CloseUserFunctionCall("SelectedWorkObjectsRenumbering")
                End If
            Case "UnassignIOsFromDevice"
                If InitialiseUserFunctionCall("UnassignIOsFromDevice", True) Then
                    UnassignedSelectedIOsFromDevice()
                    CloseUserFunctionCall("UnassignIOsFromDevice", True)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs only when every selected item is an assigned PLC I/O with a description. An empty
    ''' selection passes that check, and the loop then does nothing.
    ''' </summary>
    Private Sub UnassignedSelectedIOsFromDevice()
        If AreAssignedIOsSelected() = False Then Exit Sub   'Operation not permitted

        Dim ReferenceRootObject As SkyCadObject = Nothing

        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceIO As SkyCadPLCIO = TryCast(Item.SourceSkyCadObject, SkyCadPLCIO)
            If ReferenceIO IsNot Nothing Then
                ReferenceRootObject = ReferenceIO.RootObject

                ReferenceIO.UnassignIOFromDevice()
            End If
        Next

        ' Cached values are reset once, after all I/Os are processed, on the root of the last
        ' I/O seen.
        If ReferenceRootObject IsNot Nothing Then ReferenceRootObject.ResetCashedValues(True)

    End Sub
    ''' <summary>
    ''' Only the first unassigned I/O is called on; the rest of the selection is not passed to
    ''' it here.
    ''' </summary>
    Private Sub AssignIOsToDevice()
        Dim SelectedIOs As SkyCadDictionary = GetSelectedUnassignedIOs()

        If SelectedIOs.Count = 0 Then Exit Sub

        Dim ReferenceIO As SkyCadPLCIO = TryCast(SelectedIOs.List(0), SkyCadPLCIO)

        If ReferenceIO IsNot Nothing Then
            ReferenceIO.AssignIOsToDevice()
        End If
    End Sub
    ''' <summary>
    ''' GetSelectedWorkObjectsToRenumber only returns objects under one root, so the first
    ''' object's root can renumber the whole set.
    ''' </summary>
    Private Sub RenumberSelectedWorkObjects()
        Dim SelectedWorkObjects As SkyCadDictionary = GetSelectedWorkObjectsToRenumber()


        If SelectedWorkObjects Is Nothing OrElse SelectedWorkObjects.Count = 0 Then Exit Sub

        Dim ReferenceWorkObject As SkyCadWorkObject = TryCast(SelectedWorkObjects.List(0), SkyCadWorkObject)

        If ReferenceWorkObject IsNot Nothing Then
            ReferenceWorkObject.RootWorkObject.RenumberSelectedWorkObjects(SelectedWorkObjects)
        End If
    End Sub

    ''' <summary>
    ''' Opens the file named in a selected file-path grid cell. The cases run in order and the
    ''' first true one exits: no setting, a setting that is not a file selector, a path with no
    ''' file, or an extension the environment does not allow. Only then is the path passed to
    ''' Process.Start.
    ''' </summary>
    Private Sub OpenFileFromFileProperty()
        If SelectedSkyCadUIItems.Count < 1 Then Exit Sub
        Dim ReferenceGridCell As SkyCadGridCell = TryCast(SelectedSkyCadUIItems.InnerList(0), SkyCadGridCell)

        If ReferenceGridCell Is Nothing Then Exit Sub

        With ReferenceGridCell
            Select Case True
                Case .SourceSkyCadValueHolder Is Nothing
                    Exit Sub
                Case .SourceSkyCadValueHolder.ValueType <> SkyCadSetting.Types.FileNameSelect
                    Exit Sub
                Case IO.File.Exists(.SourceSkyCadValueHolder.GetValue(.ParentRow.SourceSkyCadWorkObject)) = False
                    Exit Sub
                Case SkyCadGlobalStuff.Session.Environment.IsFileExtensionAllowed(IO.Path.GetExtension(.SourceSkyCadValueHolder.GetValue(.ParentRow.SourceSkyCadWorkObject))) = False
                    Exit Sub
                Case Else

                    Try
                        ' The value is read again for each check and here, always against the
                        ' row's own work object.
                        Process.Start(.SourceSkyCadValueHolder.GetValue(.ParentRow.SourceSkyCadWorkObject))
                    Catch ex As Exception
                        ' A failure to start is reported with the path and the exception text
                        ' instead of being thrown.
                        Session.ShowMessage("There was an issue trying to open the file:" & vbNewLine & vbNewLine & .SourceSkyCadValueHolder.GetValue(.ParentRow.SourceSkyCadWorkObject) & vbNewLine & vbNewLine & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try

            End Select
        End With

    End Sub

    ''' <summary>
    ''' Only branches with no sleeving yet get one.
    ''' </summary>
    Private Sub AddSleevingToSelectedHarnessBranches()
        For Each ReferencehbBranch As SkyCadHarnessBranch In GetSelectedHarnessBranchesFromConnection(True).List
            ReferencehbBranch.AddWorkObject("Sleeving")
        Next
        If SkyCadGlobalStuff.Session.ActiveUI IsNot Nothing Then
            ' The session's active UI, which need not be this form, rebuilds its ribbon
            ' afterwards.
            SkyCadGlobalStuff.Session.ActiveUI.SetRibbon()
        End If
    End Sub

    ''' <summary>
    ''' Moves the selected wires, plus every wire carried by a selected connection, into a
    ''' twisted group on their cable. A wire from a second cable stops the whole transfer before
    ''' anything changes.
    ''' </summary>
    Private Sub TransferSelectedCableWiresInTwistedGroup()
        If AreSelectedObjectsWiresOfTheSameCable() = False Then Exit Sub

        Dim SelectedWires As New SkyCadDictionary
        Dim WiresToTwist As New SkyCadDictionary

        Dim ReferenceCable As SkyCadCable = Nothing

        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceWire As SkyCadWire = TryCast(Item.SourceSkyCadObject, SkyCadWire)

            If ReferenceWire IsNot Nothing AndAlso ReferenceWire.ParentCable IsNot Nothing Then
                Select Case True
                    Case ReferenceCable Is Nothing
                        ReferenceCable = ReferenceWire.ParentCable
                        WiresToTwist.Add(ReferenceWire)
                    Case ReferenceWire.ParentCable Is ReferenceCable
                        WiresToTwist.Add(ReferenceWire)
                    Case Else
                        Exit Sub
                End Select
            End If
        Next

        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceConnection As SkyCadConnection = TryCast(Item.SourceSkyCadObject, SkyCadConnection)
            If ReferenceConnection IsNot Nothing Then

                For Each ReferenceWire As SkyCadWire In ReferenceConnection.AssociatedWires(Nothing).List
                    Select Case True
                        Case ReferenceCable Is Nothing
                            ReferenceCable = ReferenceWire.ParentCable

                            WiresToTwist.Add(ReferenceWire)
                        Case ReferenceWire.ParentCable Is ReferenceCable
                            WiresToTwist.Add(ReferenceWire)
                        Case Else
                            Exit Sub
                    End Select
                Next
            End If
        Next

        ' The guard at the top passes only with two or more wires of one cable, and these
        ' loops repeat its gathering, so ReferenceCable is set by now.
        ReferenceCable.TransferInTwistedGroup(WiresToTwist)

    End Sub

    ''' <summary>
    ''' Uses the selected junction rows. When there are none, it takes every junction of each
    ''' selected terminal row. Graphical items are not read here.
    ''' </summary>
    Private Sub ResolveTerminalsConnectedTo()
        Dim SelectedJunctions As SkyCadDictionary = GetSelectedTerminalJunctions()

        If SelectedJunctions.Count = 0 Then
            Dim TerminalsToConsider As SkyCadDictionary = GetSelectedTerminals()

            For Each ReferenceTerminal As SkyCadTerminal In TerminalsToConsider.List
                For Each ReferenceJunction As SkyCadTerminalJunction In ReferenceTerminal.Junctions.List
                    SelectedJunctions.Add(ReferenceJunction)
                Next
            Next
        End If

        Dim ReferenceThreadingProcess As New SkyCadTStripResolveThreadingProcess(SelectedJunctions)
    End Sub

    ''' <summary>
    ''' Needs two or more terminal rows. The first terminal's strip sorts the whole set, and the
    ''' other terminals' strips are not compared.
    ''' </summary>
    Private Sub SortTerminalsByConnectedItems(Side As SkyCadTerminalStrip.Sides)
        Dim SelectedTerminals As SkyCadDictionary = GetSelectedTerminals()

        If SelectedTerminals.Count < 2 Then Exit Sub

        Dim ReferenceTerminal As SkyCadTerminal = TryCast(SelectedTerminals.List(0), SkyCadTerminal)

        If ReferenceTerminal Is Nothing Then Exit Sub


        If ReferenceTerminal.ParentTerminalStrip IsNot Nothing Then
            ReferenceTerminal.ParentTerminalStrip.SortTerminalsByConnectedComponent(SelectedTerminals, Side)
        End If
    End Sub
    ''' <summary>
    ''' Same rule as the sorts: two or more terminal rows, with the first terminal's strip
    ''' handling all of them.
    ''' </summary>
    Private Sub BridgeTerminalWithSameNetOnTerminalStrip()
        Dim SelectedTerminals As SkyCadDictionary = GetSelectedTerminals()

        If SelectedTerminals.Count < 2 Then Exit Sub

        Dim ReferenceTerminal As SkyCadTerminal = TryCast(SelectedTerminals.List(0), SkyCadTerminal)

        If ReferenceTerminal Is Nothing Then Exit Sub


        If ReferenceTerminal.ParentTerminalStrip IsNot Nothing Then
            ReferenceTerminal.ParentTerminalStrip.BridgeTerminalWithSameNet(SelectedTerminals)
        End If

    End Sub
    ''' <summary>
    ''' Two or more terminal rows, sorted by net through the first terminal's strip.
    ''' </summary>
    Private Sub SortTerminalsByWireNumber()
        Dim SelectedTerminals As SkyCadDictionary = GetSelectedTerminals()

        If SelectedTerminals.Count < 2 Then Exit Sub

        Dim ReferenceTerminal As SkyCadTerminal = TryCast(SelectedTerminals.List(0), SkyCadTerminal)

        If ReferenceTerminal Is Nothing Then Exit Sub


        If ReferenceTerminal.ParentTerminalStrip IsNot Nothing Then
            ReferenceTerminal.ParentTerminalStrip.SortTerminalsByNet(SelectedTerminals)
        End If
    End Sub
    ''' <summary>
    ''' Moves the selected terminals onto a strip the user picks. Terminals come from grid rows
    ''' or from graphical terminal junctions. The picker opens at the root work object of the
    ''' first terminal that is not itself a root; with no such terminal nothing happens.
    ''' </summary>
    Private Sub AssignToTerminalStrip()
        Dim SelectedTerminals As New SkyCadDictionary
        Dim AlternativeStartObject As SkyCadWorkObject = Nothing

        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList

            Dim ReferenceRow As SkyCadGridRow = TryCast(Item, SkyCadGridRow)
            Dim ReferenceItem As SkyCadGraphicalEditorItem = TryCast(Item, SkyCadGraphicalEditorItem)
            Dim ReferenceSingleTerminal As SkyCadTerminal = Nothing

            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferenceSingleTerminal = TryCast(ReferenceRow.SourceSkyCadObject, SkyCadTerminal)

                Case ReferenceItem IsNot Nothing
                    Dim ReferenceGItem As SkyCadGraphicalTerminalJunction = TryCast(Item.SourceSkyCadObject, SkyCadGraphicalTerminalJunction)
                    If ReferenceGItem IsNot Nothing AndAlso ReferenceGItem.RepresentedJunction IsNot Nothing Then

                        ReferenceSingleTerminal = ReferenceGItem.RepresentedJunction.ParentTerminal

                    End If
            End Select


            If ReferenceSingleTerminal IsNot Nothing Then
                If AlternativeStartObject Is Nothing Then
                    If ReferenceSingleTerminal.IsRootObject = False Then
                        AlternativeStartObject = ReferenceSingleTerminal.RootWorkObject
                    End If
                End If

                SelectedTerminals.Add(ReferenceSingleTerminal)
            End If
        Next

        If AlternativeStartObject Is Nothing Then Exit Sub

        Dim SelectedExplorerQueries As Dictionary(Of String, SkyCadExplorerQuery)
        SelectedExplorerQueries = AlternativeStartObject.Class.AllClassQueries

        Dim FilterQuery As SkyCadExplorerQuery = Nothing

        ' When the root's class has no "Terminal Strips" query the picker opens unfiltered,
        ' which is why the pick is type-checked below.
        If SelectedExplorerQueries.ContainsKey("Terminal Strips") Then

            FilterQuery = SelectedExplorerQueries("Terminal Strips")
        End If


        ' Opened modal, so the user's pick is known when this returns.
        Dim SelectedObjects As List(Of SkyCadObject) = ShowExplorer(AlternativeStartObject, SkyCadInterfaces.SkyCadViewSetups.FlatView, SkyCadInterfaces.TreeViewSetups.NoTree, "", FilterQuery, True, "", False, False, Nothing)

        If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub

        ' Only the first picked object is used, and it must be a terminal strip.
        Dim ReferenceTerminalStrip As SkyCadTerminalStrip = TryCast(SelectedObjects(0), SkyCadTerminalStrip)

        If ReferenceTerminalStrip Is Nothing Then Exit Sub

        Dim AssignedTerminals As List(Of SkyCadObject)


        ' The clipboard is emptied first, so the paste below carries only the terminals just
        ' cut.
        SkyCadGlobalStuff.Session.ClipBoard.Clear()
        For Each ReferenceTerminal As SkyCadTerminal In SelectedTerminals.List
            ReferenceTerminal.Cut()
        Next


        AssignedTerminals = ReferenceTerminalStrip.Paste(False, False, True)


        Dim ReferenceDictionary As New SkyCadDictionary

        For Each ReferenceObject As SkyCadObject In AssignedTerminals
            Dim ReferenceTerminal As SkyCadTerminal = TryCast(ReferenceObject, SkyCadTerminal)

            If ReferenceTerminal IsNot Nothing Then
                ' The strip of each pasted terminal is collected so that its cached values can
                ' be reset once the bridges are pruned.
                ReferenceDictionary.Add(ReferenceTerminal.ParentTerminalStrip)

                For Each ReferenceJunction As SkyCadTerminalJunction In ReferenceTerminal.Junctions.List
                    Dim SelectedConnectionPorts As New SkyCadDictionary(ReferenceJunction.BridgeConnectionPort.GetLinkedObjects(SkyCadRelationalLink.LinkDirections.Both))

                    For Each ConnectedObject As SkyCadObject In SelectedConnectionPorts.List

                        Dim ReferenceConnectionPort As SkyCadConnectionPort = TryCast(ConnectedObject, SkyCadConnectionPort)

                        ' VB reads this as (same strip) = False, so a bridge link is dropped
                        ' only when the linked junction sits on another strip. Bridges that
                        ' stay inside the target strip are kept.
                        If ReferenceConnectionPort IsNot Nothing AndAlso ReferenceConnectionPort.ParentTerminalJunction IsNot Nothing AndAlso ReferenceConnectionPort.ParentTerminalJunction.ParentTerminalStrip Is ReferenceJunction.ParentTerminalStrip = False Then
                            ReferenceJunction.BridgeConnectionPort.UnlinkFrom(ReferenceConnectionPort, SkyCadRelationalLink.LinkDirections.Both)
                        End If

                    Next
                Next

            End If
        Next

        For Each ReferenceObject As SkyCadBaseObject In ReferenceDictionary.List

            Dim ReferenceTerminalStrip1 As SkyCadTerminalStrip = TryCast(ReferenceObject, SkyCadTerminalStrip)

            If ReferenceTerminalStrip1 IsNot Nothing Then
                ReferenceTerminalStrip1.ResetCashedValues(True)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Mirrors AssignToTerminalStrip for connector pins. Pins come from grid rows or graphical
    ''' pins. The picker opens at the first non-root pin's root, filtered by "All Connectors"
    ''' when that query exists. Only a connector as the first pick is accepted, and each pin is
    ''' then assigned one at a time.
    ''' </summary>
    Private Sub AssignToConnector()
        Dim SelectedConnectorPins As New SkyCadDictionary
        Dim AlternativeStartObject As SkyCadWorkObject = Nothing

        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceRow As SkyCadGridRow = TryCast(Item, SkyCadGridRow)
            Dim ReferenceItem As SkyCadGraphicalEditorItem = TryCast(Item, SkyCadGraphicalEditorItem)
            Dim ReferencePin As SkyCadConnectorPin = Nothing

            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferencePin = TryCast(ReferenceRow.SourceSkyCadObject, SkyCadConnectorPin)

                Case ReferenceItem IsNot Nothing
                    Dim ReferenceGItem As SkyCadGraphicalConnectorPin = TryCast(Item.SourceSkyCadObject, SkyCadGraphicalConnectorPin)

                    If ReferenceGItem IsNot Nothing AndAlso ReferenceGItem.RepresentedPin IsNot Nothing Then

                        ReferencePin = ReferenceGItem.RepresentedPin
                    End If
            End Select


            If ReferencePin IsNot Nothing Then
                If AlternativeStartObject Is Nothing Then
                    If ReferencePin.IsRootObject = False Then
                        AlternativeStartObject = ReferencePin.RootWorkObject
                    End If
                End If

                SelectedConnectorPins.Add(ReferencePin)
            End If
        Next

        If AlternativeStartObject Is Nothing Then Exit Sub

        Dim SelectedExplorerQueries As Dictionary(Of String, SkyCadExplorerQuery)
        SelectedExplorerQueries = AlternativeStartObject.Class.AllClassQueries

        Dim FilterQuery As SkyCadExplorerQuery = Nothing

        If SelectedExplorerQueries.ContainsKey("All Connectors") Then

            FilterQuery = SelectedExplorerQueries("All Connectors")
        End If


        Dim SelectedObjects As List(Of SkyCadObject) = ShowExplorer(AlternativeStartObject, SkyCadInterfaces.SkyCadViewSetups.TreeView, SkyCadInterfaces.TreeViewSetups.NoTree, "", FilterQuery, True, "", False, False, Nothing)

        If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub

        Dim ReferenceConnector As SkyCadConnector = TryCast(SelectedObjects(0), SkyCadConnector)

        If ReferenceConnector Is Nothing Then Exit Sub

        For Each ReferenceConnectorPin As SkyCadConnectorPin In SelectedConnectorPins.List
            ReferenceConnector.AssignConnectorPin(ReferenceConnectorPin)
        Next

    End Sub

    ''' <summary>
    ''' Only grid rows are read. Every terminal must have exactly one junction and all must
    ''' share one strip. The first breach shows a message and stops with nothing changed.
    ''' </summary>
    Private Sub GroupStackTerminals()
        Dim ReferenceTerminalStrip As SkyCadTerminalStrip = Nothing
        Dim SelectedTerminals As New SkyCadDictionary

        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceTerminal As SkyCadTerminal = Nothing
            Dim ReferenceRow As SkyCadGridRow = TryCast(Item, SkyCadGridRow)
            Dim ReferenceItem As SkyCadGraphicalEditorItem = TryCast(Item, SkyCadGraphicalEditorItem)

            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferenceTerminal = TryCast(ReferenceRow.SourceSkyCadObject, SkyCadTerminal)

            End Select

            If ReferenceTerminal IsNot Nothing Then
                If ReferenceTerminal.Junctions.Count <> 1 Then
                    ShowMessage("Only single level terminals should be selected when attempting a group stack operation.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                Else
                    SelectedTerminals.Add(ReferenceTerminal)

                    If ReferenceTerminalStrip Is Nothing Then
                        ReferenceTerminalStrip = ReferenceTerminal.ParentTerminalStrip
                    Else
                        If ReferenceTerminal.ParentTerminalStrip IsNot ReferenceTerminalStrip Then
                            ShowMessage("Only terminals that belong to the same terminal strip can be group stacked.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Exit Sub
                        End If
                    End If
                End If
            End If
        Next

        If SelectedTerminals.Count = 0 Then Exit Sub

        Dim ReferenceInputWindow As SkyCadTerminalStripStackForm

        ReferenceInputWindow = New SkyCadTerminalStripStackForm(Session.Messages.GetMessage("SkyCadGridRow_StackTerminalStrip"))
        ReferenceInputWindow.ShowDialog()
        ' An empty response or "Cancel" from the stacking form aborts the command.
        If ReferenceInputWindow.Response = "" Or ReferenceInputWindow.Response = "Cancel" Then Exit Sub

        Dim ReferenceProcess As SkyCadGroupStackThreadingProcess
        Dim NumberOfLevels As Integer
        Dim Order As SkyCadTerminalStrip.TerminalStackingMethods

        ' Any level choice other than Two or Three becomes four levels.
        Select Case ReferenceInputWindow.IndicatedLavels
            Case SkyCadTerminalStripStackForm.Levels.Two
                NumberOfLevels = 2
            Case SkyCadTerminalStripStackForm.Levels.Three
                NumberOfLevels = 3
            Case Else
                NumberOfLevels = 4
        End Select


        ' When the form reports neither order, Order keeps its enum's default value.
        Select Case ReferenceInputWindow.IndicatedOrder
            Case SkyCadTerminalStripStackForm.Orders.Sequential
                Order = SkyCadTerminalStrip.TerminalStackingMethods.Sequential
            Case SkyCadTerminalStripStackForm.Orders.Split
                Order = SkyCadTerminalStrip.TerminalStackingMethods.Split
        End Select

        ReferenceProcess = New SkyCadGroupStackThreadingProcess(ReferenceTerminalStrip, SelectedTerminals, NumberOfLevels, Order)
        ReferenceProcess.Close()


    End Sub
    ''' <summary>
    ''' Every selected item must be a work object that shows its tag-frozen property; otherwise
    ''' nothing changes and no message appears. The ShowMessage parameter hides the method of
    ''' the same name, so the calls below go through Me.
    ''' </summary>
    Private Sub FreezeTagsForSelectedItems(Optional Freeze As Boolean = True, Optional ShowMessage As Boolean = True)

        If AreSelectedObjectsTagFreezable() = False Then Exit Sub

        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceWorkObject As SkyCadWorkObject = TryCast(Item.SourceSkyCadObject, SkyCadWorkObject)

            If ReferenceWorkObject IsNot Nothing Then
                ReferenceWorkObject.ProcessFreezeOnRelatedObject(Freeze)
            End If
        Next

        If ShowMessage Then
            If Freeze = True Then
                Me.ShowMessage("Selected items' ID frozen.<br><br>Renumbering process will no longer apply to these items.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                Me.ShowMessage("Selected items' ID thawed.<br><br>Renumbering process will now apply to these items.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Any selected item that is neither a grid row nor a graphical editor item stops the merge
    ''' before anything changes. The strip used is the one of the last terminal found. The
    ''' ribbon is rebuilt afterwards because stacking changes which terminal commands apply.
    ''' </summary>
    Private Sub MergeSelectedTerminals()

        Dim AllTerminals As New SkyCadDictionary
        Dim TerminalStrip As SkyCadTerminalStrip = Nothing

        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceRow As SkyCadGridRow = TryCast(Item, SkyCadGridRow)
            Dim ReferenceGraphicalItem As SkyCadGraphicalEditorItem = TryCast(Item, SkyCadGraphicalEditorItem)
            Dim ReferenceTerminal As SkyCadTerminal = Nothing

            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferenceTerminal = TryCast(ReferenceRow.SourceSkyCadObject, SkyCadTerminal)

                Case ReferenceGraphicalItem IsNot Nothing
                    Dim ReferenceItem As SkyCadGraphicalTerminalJunction = TryCast(Item.SourceSkyCadObject, SkyCadGraphicalTerminalJunction)
                    If ReferenceItem IsNot Nothing AndAlso ReferenceItem.RepresentedJunction IsNot Nothing Then
                        ReferenceTerminal = ReferenceItem.RepresentedJunction.ParentTerminal
                    End If
                Case Else
                    Exit Sub
            End Select

            If ReferenceTerminal IsNot Nothing Then
                TerminalStrip = ReferenceTerminal.ParentTerminalStrip

                AllTerminals.Add(ReferenceTerminal)
            End If

        Next

        If TerminalStrip IsNot Nothing Then
            TerminalStrip.MergeTerminals(AllTerminals)
        End If

        SetRibbon()
    End Sub

    ''' <summary>
    ''' Only terminals with more than one junction are passed on, and an unsupported item stops
    ''' the whole command. The process is still created and closed when the list is empty.
    ''' </summary>
    Private Sub UnstackSelectedTerminals()
        Dim AllTerminals As New SkyCadDictionary

        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceRow As SkyCadGridRow = TryCast(Item, SkyCadGridRow)
            Dim ReferenceGraphicalItem As SkyCadGraphicalEditorItem = TryCast(Item, SkyCadGraphicalEditorItem)
            Dim ReferenceTerminal As SkyCadTerminal = Nothing

            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferenceTerminal = TryCast(ReferenceRow.SourceSkyCadObject, SkyCadTerminal)

                Case ReferenceGraphicalItem IsNot Nothing
                    Dim ReferenceItem As SkyCadGraphicalTerminalJunction = TryCast(Item.SourceSkyCadObject, SkyCadGraphicalTerminalJunction)
                    If ReferenceItem IsNot Nothing AndAlso ReferenceItem.RepresentedJunction IsNot Nothing Then
                        ReferenceTerminal = ReferenceItem.RepresentedJunction.ParentTerminal
                    End If
                Case Else
                    Exit Sub
            End Select

            If ReferenceTerminal IsNot Nothing Then
                If ReferenceTerminal.Junctions.Count > 1 Then
                    AllTerminals.Add(ReferenceTerminal)
                End If
            End If
        Next

        Dim ReferenceProcess As New SkyCadUnstackThreadingProcess(AllTerminals)
        ReferenceProcess.Close()

        SetRibbon()
    End Sub

    ''' <summary>
    ''' With Shift held, the user picks the base class from the "Work field class list" query;
    ''' otherwise "Component" is used. Either way the base must derive from "Work field
    ''' classes".
    ''' </summary>
    Protected Overridable Sub CreateComponentClass()
        Dim Component As SkyCadClass = Nothing
        If My.Computer.Keyboard.ShiftKeyDown = True Then
            Dim ExplorerQueries As Dictionary(Of String, SkyCadExplorerQuery) = SkyCadGlobalStuff.Session.Environment.ExplorerQueries
            Dim SelectionQuery As SkyCadExplorerQuery = ExplorerQueries("Work field class list")

            Dim SelectedObjects As List(Of SkyCadObject) = ShowExplorer(SkyCadGlobalStuff.Session.Environment, SkyCadInterfaces.SkyCadViewSetups.FlatView, SkyCadInterfaces.TreeViewSetups.NoTree, "", SelectionQuery, True, "", False, False, Nothing)
            If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub
            Component = TryCast(SelectedObjects(0), SkyCadClass)

        Else
            Component = SkyCadGlobalStuff.Session.Environment.GetClassByName("Component")
        End If

        'In case we are not working with a valid Component class, we exit the sub right away
        If Component Is Nothing OrElse Component.IsSubClassOf("Work field classes") = False Then
            Exit Sub
        End If

        'We create a new class using the Component
        Dim NewClassName = ""
        Dim ValidClassName As Boolean = False
        ' Asks until the name is new. A blank name, or a cancelled dialog returning Nothing,
        ' ends the command. A duplicate re-prompts with the rejected name filled in.
        Do Until ValidClassName = True
            NewClassName = Component.Session.GetUserInput_OLD("Enter name for new class:", NewClassName, MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
            If String.IsNullOrWhiteSpace(NewClassName) Then Exit Sub
            If Component.Environment.ClassList.ContainsKey(NewClassName) Then
                Component.Session.ShowMessage("A class named '" & NewClassName & "' already exists.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                ValidClassName = True
            End If
        Loop

        'If we reach that point, we can create the new component class.
        Dim NewComponentClass As New SkyCadClass(Component, NewClassName, False, False, False)
        ' Each new class gets the Root and IEC Root object settings before its explorer opens.
        NewComponentClass.AddSetting("Root", SkyCadSetting.Types.SkyCadObject, "", False, False, True)
        NewComponentClass.AddSetting("IEC Root", SkyCadSetting.Types.SkyCadObject, "", False, False, True)

        ShowExplorer(NewComponentClass, SkyCadInterfaces.SkyCadViewSetups.FlatView, SkyCadInterfaces.TreeViewSetups.ThreeView)
    End Sub


    ''' <summary>
    ''' Groups two or more selected connection points under a new group object. With no
    ''' ClassName, "Connection point group" is used, or, with Shift held, a subclass picked from
    ''' its SubClassList query. A ClassName the environment does not know falls back to the same
    ''' default.
    ''' </summary>
    Private Sub GroupConnectionPoints(Optional ClassName As String = Nothing)
        Dim SelectedConnectionPoints As SkyCadDictionary = GetSelectedConnectionPoints()

        If SelectedConnectionPoints.Count < 2 Then Exit Sub

        Dim ReferenceClass As SkyCadClass = Nothing

        If ClassName Is Nothing Then
            ReferenceClass = SkyCadGlobalStuff.Session.Environment.GetClassByName("Connection point group")

            If My.Computer.Keyboard.ShiftKeyDown = True Then
                Dim SelectionQuery As SkyCadExplorerQuery = ReferenceClass.ExplorerQueries(Nothing)("SubClassList")

                Dim SelectedObjects As List(Of SkyCadObject) = ShowExplorer(ReferenceClass, SkyCadInterfaces.SkyCadViewSetups.FlatView, SkyCadInterfaces.TreeViewSetups.NoTree, "", SelectionQuery, True, "", False, False, Nothing)
                If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub
                ReferenceClass = TryCast(SelectedObjects(0), SkyCadClass)
                If ReferenceClass Is Nothing OrElse ReferenceClass.IsSubClassOf("Connection point group") = False Then Exit Sub
            End If
        Else
            ReferenceClass = SkyCadGlobalStuff.Session.Environment.GetClassByName(ClassName)
            If ReferenceClass Is Nothing Then ReferenceClass = SkyCadGlobalStuff.Session.Environment.GetClassByName("Connection point group")
        End If

        Dim ReferenceConnectionCarrier As SkyCadInterfaces.ISkyCadConnectionPointCarrier = Nothing
        ' All points must sit under one topmost carrier, because the group is created under
        ' that carrier.
        For Each ReferenceConnectionPoint As SkyCadConnectionPoint In SelectedConnectionPoints.List
            If ReferenceConnectionCarrier Is Nothing Then
                ReferenceConnectionCarrier = ReferenceConnectionPoint.TopMostConnectionPointCarrier
            Else
                If ReferenceConnectionCarrier IsNot ReferenceConnectionPoint.TopMostConnectionPointCarrier Then
                    ShowMessage("Selected connection points must belong to the same workblock.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If
            End If
        Next

        If ReferenceConnectionCarrier Is Nothing Then Exit Sub
        Dim NewConnectionGroup As SkyCadConnectionPointGroup = TryCast(SkyCadWorkObject.CreateNewWorkObject(TryCast(ReferenceConnectionCarrier, SkyCadObject), ReferenceClass.Name), SkyCadConnectionPointGroup)

        If NewConnectionGroup Is Nothing Then Exit Sub

        For Each ReferenceConnectionPoint As SkyCadConnectionPoint In SelectedConnectionPoints.List
            ReferenceConnectionPoint.LinkWith(NewConnectionGroup, "GroupedIn")
        Next

        Dim Cancelled As Boolean = False
        ' Modal explorer on the new group. Cancelled is passed by reference and comes back
        ' True when the user cancels.
        ShowExplorer(NewConnectionGroup, SkyCadInterfaces.SkyCadViewSetups.FlatView, SkyCadInterfaces.TreeViewSetups.ThreeView, "", Nothing, True, "", False, False, Cancelled)

        If Cancelled Then
            ' A cancel is answered with the session's Undo. Otherwise a workblock carrier is
            ' remapped to its represented work object.
            SkyCadGlobalStuff.Session.Undo(True)
        Else
            Dim ConnectionCarrierAsWorkBlock As SkyCadWorkBlock = TryCast(ReferenceConnectionCarrier, SkyCadWorkBlock)

            If ConnectionCarrierAsWorkBlock IsNot Nothing AndAlso ConnectionCarrierAsWorkBlock.RepresentedWorkObject IsNot Nothing Then
                ConnectionCarrierAsWorkBlock.RepresentedWorkObject.MapWithWorkBlock(ConnectionCarrierAsWorkBlock, True)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Drops cached values on every opened work object and all cached query results before the
    ''' active view redraws. With Shift held, validation status is also reset: on every child
    ''' work object when the view's root is the session itself, otherwise on the root only.
    ''' </summary>
    Protected Overridable Sub FormRefresh()
        SkyCadGlobalStuff.Session.RefreshCollaborativeInfo()

        For Each ReferenceWorkObject As SkyCadWorkObject In SkyCadGlobalStuff.Session.OpenedWorkObjects(Nothing).List
            ReferenceWorkObject.ResetCashedValues(True)
        Next

        SkyCadQueryResult.CashedQueryResults.Clear()

        Dim ReferenceSkyCadMDIWorkView As SkyCadView = TryCast(ActiveView, SkyCadView)
        Dim ReferenceLibraryEditor As SkyCadLibraryEditor = TryCast(ActiveView, SkyCadLibraryEditor)

        Select Case True
            Case ReferenceSkyCadMDIWorkView IsNot Nothing
                If My.Computer.Keyboard.ShiftKeyDown = True Then
                    If ReferenceSkyCadMDIWorkView.RootObject Is ReferenceSkyCadMDIWorkView.RootObject.Session Then

                        For Each ReferenceWorkobject As SkyCadWorkObject In ReferenceSkyCadMDIWorkView.RootObject.Session.ChildrenWorkObjects.List
                            ReferenceWorkobject.ResetValidationStatus()
                        Next
                    Else
                        ReferenceSkyCadMDIWorkView.RootObject.ResetValidationStatus()
                    End If
                End If
                ReferenceSkyCadMDIWorkView.Refresh()
            Case ReferenceLibraryEditor IsNot Nothing
                ReferenceLibraryEditor.Refresh()
            Case Else
                'We do nothing.
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds ObjectsPerOptionOrRevision from the selection. Each active option maps to the
    ''' objects valid because of it, and each revision to the objects born with it. A viewer
    ''' status of 0 or more for "HighlightPerOption" returns before the map is touched.
    ''' </summary>
    Private Sub SetHighlightPerOption() Implements ISkyCadUI.SetHighlightPerOption
        Try
            If SkyCadGlobalStuff.Session.GetViewerStatusForFunctionCall("HighlightPerOption") > -1 Then
                Exit Sub
            End If
            ' The map is cleared before the toggle checks, so switching highlighting off also
            ' empties it.
            ObjectsPerOptionOrRevision.Clear()
            If OptionHighlightRibbonItem Is Nothing Then Exit Sub

            If OptionHighlightRibbonItem.Status = SkyCadRibbonItem.Statuses.Unselected Then Exit Sub

            If SelectedSkyCadUIItems.Count > 0 Then

                Dim ReferenceRootObject As SkyCadWorkObject = SelectedSkyCadUIItems(0).SourceSkyCadObject.RootWorkObject
                Dim ReferenceLibrary As SkyCadLibrary = TryCast(ReferenceRootObject, SkyCadLibrary)

                ' Libraries are left out, and the root comes from the first selected item
                ' only.
                If ReferenceRootObject IsNot Nothing AndAlso ReferenceLibrary Is Nothing Then
                    Dim SubSkyCadObjectDictionary As SkyCadDictionary = ReferenceRootObject.GetSubSkyCadObjectsCollection

                    For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
                        Dim ReferenceOption As SkyCadOption = TryCast(Item.SourceSkyCadObject, SkyCadOption)
                        Dim ReferenceRevision As SkyCadRevision = TryCast(Item.SourceSkyCadObject, SkyCadRevision)

                        If ReferenceOption Is Nothing AndAlso ReferenceRevision Is Nothing Then
                            ' An item that is neither an option nor a revision stands for its
                            ' baseline option, when it has configuration tools.
                            If Item.SourceSkyCadObject.ChildConfigurationTools IsNot Nothing Then ReferenceOption = Item.SourceSkyCadObject.ChildConfigurationTools.BaseLineOption
                        End If

                        Select Case True
                            Case ReferenceOption IsNot Nothing
                                If ReferenceOption.IsActive = True Then
                                    Dim ReferenceDictionary As New SkyCadDictionary

                                    For Each ReferenceObject As SkyCadObject In SubSkyCadObjectDictionary.List
                                        If ReferenceObject.IsValidBecauseOfOption(ReferenceOption) = True Then
                                            ReferenceDictionary.Add(ReferenceObject)
                                        End If
                                    Next

                                    ' If two selected items resolve to the same option or
                                    ' revision, this Add throws on the repeated key. The catch
                                    ' then ends the build, and the map keeps the entries added
                                    ' so far.
                                    ObjectsPerOptionOrRevision.Add(ReferenceOption, ReferenceDictionary)
                                End If
                            Case ReferenceRevision IsNot Nothing
                                Dim ReferenceDictionary As New SkyCadDictionary

                                For Each ReferenceObject As SkyCadObject In SubSkyCadObjectDictionary.List
                                    If ReferenceObject.WasBornWithSpecifiedRevision(ReferenceRevision) = True Then
                                        ReferenceDictionary.Add(ReferenceObject)
                                    End If
                                Next

                                ObjectsPerOptionOrRevision.Add(ReferenceRevision, ReferenceDictionary)
                            Case Else
                                'We do nothing.
                        End Select
                    Next
                End If
            End If
        Catch ex As Exception

        End Try

        ' The form repaints even when the build failed.
        Refresh()
    End Sub

    ''' <summary>
    ''' Builds the ribbon for the current selection from scratch. When no template is passed, a
    ''' new one is made and attached to FormRibbon; a passed template is only filled in. The
    ''' active view adds its items first, then the common items follow, many of them only for a
    ''' matching selection.
    ''' </summary>
    Public Overridable Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As SkyCadMenuAndRibbonTemplate = Nothing) As SkyCadMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then
            'We then create a new template.
            UIMenuAndRibbonTemplate = New SkyCadMenuAndRibbonTemplate
            FormRibbon.RibbonTemplate = UIMenuAndRibbonTemplate
        End If


        '--> Creates a new tab for Home related functions
        Dim HomeTab As SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")

        If ActiveView IsNot Nothing Then
            UIMenuAndRibbonTemplate = ActiveView.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        End If

        '--> Creates a new section related to Undo/Redo
        Dim HomeRibbonTabUndoRedoSection As SkyCadRibbonTabSection = HomeTab.GetOrCreateSection("Undo/Redo")

        Dim UndoRibbonItem As SkyCadRibbonItem = HomeRibbonTabUndoRedoSection.GetorCreateRibbonItem(, True, "Undo", SkyCadRibbonItem.Sizes.Small, "Undo", SkyCadGlobalStuff.Session, "Undo")

        Dim RedoRibbonItem As SkyCadRibbonItem = HomeRibbonTabUndoRedoSection.GetorCreateRibbonItem(, True, "Redo", SkyCadRibbonItem.Sizes.Small, "Redo", SkyCadGlobalStuff.Session, "Redo")

        'We set the undo/redo statuses
        SetUndoRedoStatuses(UIMenuAndRibbonTemplate)


        ' The connection-point section goes on the Drawing tab of an editor form and on Home
        ' in an explorer form.
        If GetSelectedConnectionPoints.Count > 1 Then
            Dim ReferenceTab As SkyCadRibbonTab = Nothing
            Dim ReferenceSection As SkyCadRibbonTabSection

            Select Case True
                Case TypeOf (Me) Is SkyCadEditorForm
                    ReferenceTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Drawing")
                Case TypeOf (Me) Is SkyCadExplorerForm
                    ReferenceTab = HomeTab
            End Select

            ReferenceSection = ReferenceTab.GetOrCreateSection("Connection points Tools")
            ReferenceSection.GetorCreateRibbonItem(, True, cstGroupConnectionPoints, SkyCadRibbonItem.Sizes.Large, "Group connection points together", Me, cstGroupConnectionPoints)
        End If




        Dim CatalogueTab As SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Catalogue tools")

        Dim ClasstSection As SkyCadRibbonTabSection = CatalogueTab.GetOrCreateSection("Class tools")

        ClasstSection.GetorCreateRibbonItem(, True, "CreateComponentClass", SkyCadRibbonItem.Sizes.Large, "Create class", Me, "CreateComponentClass")


        '--> Process functions
        If AreSelectedItemsConnectorPins() Then
            Dim ProcessSection As SkyCadRibbonTabSection = HomeTab.GetOrCreateSection("Process functions")

            ProcessSection.GetorCreateRibbonItem(, True, "AssignToConnector", SkyCadRibbonItem.Sizes.Large, "Assign to Connector", Me, "AssignToConnector")

        End If

        ' AreSelectedItemsTerminals is also True for an empty selection.
        If AreSelectedItemsTerminals() Then
            Dim ConnectivityTab As SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")


            Dim ConnectivitySection As SkyCadRibbonTabSection = ConnectivityTab.GetOrCreateSection("Assign")
            ConnectivitySection.GetorCreateRibbonItem(, True, "AssignToTerminalStrip", SkyCadRibbonItem.Sizes.Large, "Assign to terminal strip", Me, "AssignToTerminalStrip")
        End If

        ' Stack commands need two or more terminals on one strip, none of them already
        ' stacked.
        If GetCommonParentTerminalStripFromSelectedTerminals() IsNot Nothing AndAlso AreSelectedTerminalsStacked() = False Then
            Dim ConnectivityTab As SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")

            Dim ConnectivitySection As SkyCadRibbonTabSection = ConnectivityTab.GetOrCreateSection("Stack")
            ConnectivitySection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "MergeTerminals", SkyCadRibbonItem.Sizes.Large, "Stack selected terminals", Me, "MergeTerminals")
            ' Group stacking reads only grid rows, so it is offered only when the selection is
            ' not made entirely of graphical items.
            If AreSelectedObjectsGraphicalEditorItems() = False Then ConnectivitySection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "StackTerminals", SkyCadRibbonItem.Sizes.Large, "Group stack terminals", Me, "GroupStackTerminals")

        End If

        If AreSelectedTerminalsStacked() Then
            Dim ConnectivityTab As SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")
            Dim ConnectivitySection As SkyCadRibbonTabSection = ConnectivityTab.GetOrCreateSection("General")
            ConnectivitySection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "UnStackTerminals", SkyCadRibbonItem.Sizes.Large, "Unstack terminals", Me, "UnstackTerminals")
        End If

        Dim ReferenceDictionary As SkyCadDictionary = GetSelectedTerminals()
        If ReferenceDictionary.Count > 1 Then
            Dim ConnectivityTab As SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")
            Dim ConnectivitySection As SkyCadRibbonTabSection = ConnectivityTab.GetOrCreateSection("General")

            ConnectivitySection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.MultipleMenuCallers, True, "BridgeJunctions", SkyCadRibbonItem.Sizes.Large, "Bridge junctions with same wire number.", Me, "BridgeJunctionsWithSameNet", False)
            ConnectivitySection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.MultipleMenuCallers, True, "SortByWireNumber", SkyCadRibbonItem.Sizes.Large, "Sort based on wire number.", Me, "cstSortTerminalsByWireNumber", False)


            Dim ReferenceTerminal As SkyCadTerminal = TryCast(ReferenceDictionary.List(0), SkyCadTerminal)

            ' Side sort items need the first terminal to be single level and on a strip. That
            ' strip's side labels name the items.
            If ReferenceTerminal IsNot Nothing AndAlso ReferenceTerminal.ParentTerminalStrip IsNot Nothing AndAlso ReferenceTerminal.Junctions.Count = 1 Then
                Dim SideAName As String = ReferenceTerminal.ParentTerminalStrip.GetSideALabel
                Dim SideBName As String = ReferenceTerminal.ParentTerminalStrip.GetSideBLabel

                Dim SideAItem As SkyCadRibbonItem = ConnectivitySection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "SortExteriorElement", SkyCadRibbonItem.Sizes.Large, "Sort based on " & SideAName & " elements", Me, "SortAccordingToSideAItems", False)
                Dim SideBItem As SkyCadRibbonItem = ConnectivitySection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "SortInteriorElement", SkyCadRibbonItem.Sizes.Large, "Sort based on " & SideBName & " elements", Me, "SortAccordingToSideBItems", False)
            End If

            ConnectivitySection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "ResolveConnectedTo", SkyCadRibbonItem.Sizes.Large, "Resolve connectivity", Me, "ResolveConnectedToOnTerminals")



        ElseIf ReferenceDictionary.Count = 1 Then


            Dim ConnectivityTab As SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")
            Dim ConnectivitySection As SkyCadRibbonTabSection = ConnectivityTab.GetOrCreateSection("General")
            ConnectivitySection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "ResolveConnectedTo", SkyCadRibbonItem.Sizes.Large, "Resolve connectivity", Me, "ResolveConnectedToOnTerminals")
        End If

        ReferenceDictionary = GetSelectedTerminalJunctions()
        If ReferenceDictionary.Count > 0 Then

            Dim ConnectivityTab As SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")
            Dim ConnectivitySection As SkyCadRibbonTabSection = ConnectivityTab.GetOrCreateSection("General")

            ConnectivitySection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "ResolveConnectedTo", SkyCadRibbonItem.Sizes.Large, "Resolve connectivity", Me, "ResolveConnectedToOnTerminals")
        End If


        ' AreSelectedObjectsTagFreezable is True for an empty selection, so the freeze and
        ' thaw items also appear with nothing selected.
        If AreSelectedObjectsTagFreezable() = True Then
            Dim RenumberingTab As SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")
            Dim RenumberingSection As SkyCadRibbonTabSection = RenumberingTab.GetOrCreateSection("Freeze/Thaw tags")

            RenumberingSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "FreezeID", SkyCadRibbonItem.Sizes.Large, "Freeze ID for selected elements", Me, "FreezeTasg", , , , , "Freeze ID")

            RenumberingSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "ThawID", SkyCadRibbonItem.Sizes.Large, "Thaw ID for selected elements", Me, "ThawTags", , , , , "Thaw ID")

        End If

        If AreSelectedObjectsWiresOfTheSameCable() Then
            Dim ProcessSection As SkyCadRibbonTabSection = HomeTab.GetOrCreateSection("Process functions")

            ProcessSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "DefineAsTwistedGroup", SkyCadRibbonItem.Sizes.Large, "Define as twisted wire group.", Me, "TransferInTwistedGroup")

        End If


        If IsSelectedItemValueHolder() Then
            Dim ProcessSection As SkyCadRibbonTabSection = HomeTab.GetOrCreateSection("File functions")

            ProcessSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.MultipleMenuCallers, True, cstOpenFile, SkyCadRibbonItem.Sizes.Large, "Open file", Me, cstOpenFile)

        End If

        Dim KeyBoardTab As SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Keyboard shortcuts")
        Dim KeyBoardSection As SkyCadRibbonTabSection = KeyBoardTab.GetOrCreateSection("Keyboard shortcuts")

        Dim DefineKeyBoardShortCut As SkyCadRibbonItem = KeyBoardSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "KeyBoardShortcut", SkyCadRibbonItem.Sizes.Large, "Define keyboard shortcut", Me, "DefineKeyBoardShortCut", False, True, , True, "Keyboard shortcut")


        Dim ReferenceConnector As SkyCadConnector = GetSingleConnectorSelected()

        If ReferenceConnector IsNot Nothing Then
            Dim ProcessSection As SkyCadRibbonTabSection = HomeTab.GetOrCreateSection("Process functions")

            ' The caller here is the connector, not the form, so the connector handles
            ' SwitchConnectorGender.
            ProcessSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.MultipleMenuCallers, True, "ConnectorGenderLarge", SkyCadRibbonItem.Sizes.Large, "Switch connector gender (Plug <-> Jack)", ReferenceConnector, "SwitchConnectorGender", , , , , "Switch connector gender")
        End If

        Dim ReferenceDictionaryWorkObjects As SkyCadDictionary = GetSelectedWorkObjectsToRenumber()
        If ReferenceDictionaryWorkObjects.Count > 0 Then
            Dim RenumberingTab As SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")
            Dim RenumberingSection As SkyCadRibbonTabSection = RenumberingTab.GetOrCreateSection("Selected Items renumbering process")

            Dim RenumberingItem As SkyCadRibbonItem = RenumberingSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "SelectedComponentRenumbering", SkyCadRibbonItem.Sizes.Large, "Renumber selected components", Me, "SelectedWorkObjectsRenumbering")

        End If

        ' AreAssignedIOsSelected is True for an empty selection as well.
        If AreAssignedIOsSelected() = True Then
            Dim IoTab As SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("I/O management")
            ' The I/O tab holds one large item per column.
            IoTab.MaxLargeItemsPerColumn = 1



            Dim UnassignedIOsFromDeviceSection As SkyCadRibbonTabSection = IoTab.GetOrCreateSection("I/O management")

            UnassignedIOsFromDeviceSection.GetorCreateRibbonItem(SkyCadRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "UnassignFromDevice", SkyCadRibbonItem.Sizes.Large, "Unassign I/Os from device", Me, "UnassignIOsFromDevice")


        End If

        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' Collects work objects whose class derives from "Work field classes", taking a
    ''' workblock's represented object in place of the block. The root of the first work object
    ''' found sets the scope; objects under another root are skipped without notice.
    ''' </summary>
    Private Function GetSelectedWorkObjectsToRenumber() As SkyCadDictionary
        Dim ReturnDictionary As New SkyCadDictionary
        Dim RootWorkObject As SkyCadWorkObject = Nothing


        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim TargetWorkObject As SkyCadWorkObject = TryCast(Item.SourceSkyCadObject, SkyCadWorkObject)
            Dim ReferenceBLock As SkyCadWorkBlock = TryCast(Item.SourceSkyCadObject, SkyCadWorkBlock)
            If ReferenceBLock IsNot Nothing Then
                TargetWorkObject = ReferenceBLock.RepresentedWorkObject
            End If

            If TargetWorkObject IsNot Nothing AndAlso RootWorkObject Is Nothing Then RootWorkObject = TargetWorkObject.RootWorkObject

            If TargetWorkObject IsNot Nothing AndAlso TargetWorkObject.RootWorkObject Is RootWorkObject AndAlso TargetWorkObject.Class IsNot Nothing AndAlso TargetWorkObject.Class.IsSubClassOf("Work field classes") Then
                ReturnDictionary.Add(TargetWorkObject)
            End If
        Next

        Return ReturnDictionary
    End Function

    ''' <summary>
    ''' Resolves pins, graphical pins, connectors and workblocks to their connector and returns
    ''' it only when all agree. Items that resolve to nothing are skipped, and two different
    ''' connectors give Nothing.
    ''' </summary>
    Protected Function GetSingleConnectorSelected() As SkyCadConnector
        Dim Connector As SkyCadConnector = Nothing
        For Each ReferenceItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceConnectorPin As SkyCadConnectorPin = TryCast(ReferenceItem.SourceSkyCadObject, SkyCadConnectorPin)
            Dim ReferenceGraphicalConnectorPin As SkyCadGraphicalConnectorPin = TryCast(ReferenceItem.SourceSkyCadObject, SkyCadGraphicalConnectorPin)
            Dim ReferenceConnector As SkyCadConnector = TryCast(ReferenceItem.SourceSkyCadObject, SkyCadConnector)
            Dim ReferenceBlock As SkyCadWorkBlock = TryCast(ReferenceItem.SourceSkyCadObject, SkyCadWorkBlock)

            Select Case True
                Case ReferenceConnectorPin IsNot Nothing
                    ReferenceConnector = ReferenceConnectorPin.ParentConnector
                Case ReferenceConnector IsNot Nothing
                    'We do nothing
                Case ReferenceGraphicalConnectorPin IsNot Nothing
                    If ReferenceGraphicalConnectorPin.RepresentedPin IsNot Nothing Then
                        If ReferenceGraphicalConnectorPin.RepresentedPin.ParentConnector IsNot Nothing Then
                            ReferenceConnector = ReferenceGraphicalConnectorPin.RepresentedPin.ParentConnector
                        End If
                    End If
                Case ReferenceBlock IsNot Nothing
                    ReferenceConnector = TryCast(ReferenceBlock.RepresentedWorkObject, SkyCadConnector)
                Case Else
                    ReferenceConnector = Nothing
            End Select

            If ReferenceConnector IsNot Nothing Then
                Select Case True
                    Case Connector Is Nothing
                        Connector = ReferenceConnector
                    Case Connector IsNot ReferenceConnector
                        Return Nothing
                End Select
            End If
        Next

        Return Connector
    End Function

    ''' <summary>
    ''' Runs the same tests as OpenFileFromFileProperty except the extension check, so Open file
    ''' can be offered for a file the command then declines.
    ''' </summary>
    Private Function IsSelectedItemValueHolder() As Boolean
        If SelectedSkyCadUIItems.Count <> 1 Then Return False

        Dim ReferenceGridCell As SkyCadGridCell = TryCast(SelectedSkyCadUIItems.InnerList(0), SkyCadGridCell)

        If ReferenceGridCell Is Nothing OrElse ReferenceGridCell.SourceSkyCadValueHolder Is Nothing Then Return False

        If ReferenceGridCell.SourceSkyCadValueHolder.ValueType = SkyCadSetting.Types.FileNameSelect AndAlso IO.File.Exists(ReferenceGridCell.SourceSkyCadValueHolder.GetValue(ReferenceGridCell.ParentRow.SourceSkyCadWorkObject)) Then
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' Collects the harness branches of selected connections. With OnlyWithoutSleeving set,
    ''' branches that already have sleeving are left out.
    ''' </summary>
    Private Function GetSelectedHarnessBranchesFromConnection(Optional OnlyWithoutSleeving As Boolean = False) As SkyCadDictionary
        Dim ReturnDictionary As New SkyCadDictionary

        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceConnection As SkyCadConnection = TryCast(Item.SourceSkyCadObject, SkyCadConnection)

            Select Case True
                Case ReferenceConnection IsNot Nothing
                    For Each NetBranch As SkyCadNetBranch In ReferenceConnection.AssociatedNetBranches.List
                        Dim ReferencehBranch As SkyCadHarnessBranch = TryCast(NetBranch, SkyCadHarnessBranch)
                        Select Case True
                            Case ReferencehBranch Is Nothing
                                'Do nothing
                            Case ReferencehBranch.HasSleeving
                                If OnlyWithoutSleeving = False Then ReturnDictionary.Add(ReferencehBranch)
                            Case Else
                                ReturnDictionary.Add(ReferencehBranch)
                        End Select
                    Next
            End Select
        Next

        Return ReturnDictionary
    End Function
    ''' <summary>
    ''' True when the selection names at least two wires, all of one cable that is not yet a
    ''' twisted group. Wires come from selected wires that have a cable, and from the wires of
    ''' selected connections. At least two items must be selected, so a single connection
    ''' carrying three wires of one cable gives False.
    ''' </summary>
    Private Function AreSelectedObjectsWiresOfTheSameCable() As Boolean
        Dim SelectedWires As New SkyCadDictionary
        Dim ReferenceCable As SkyCadCable = Nothing

        If SelectedSkyCadUIItems.Count < 2 Then Return False
        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceWire As SkyCadWire = TryCast(Item.SourceSkyCadObject, SkyCadWire)

            If ReferenceWire IsNot Nothing AndAlso ReferenceWire.ParentCable IsNot Nothing Then
                Select Case True
                    Case ReferenceCable Is Nothing
                        ReferenceCable = ReferenceWire.ParentCable
                        SelectedWires.Add(ReferenceWire)
                    Case ReferenceWire.ParentCable Is ReferenceCable
                        SelectedWires.Add(ReferenceWire)
                    Case Else
                        Return False
                End Select
            End If
        Next

        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceConnection As SkyCadConnection = TryCast(Item.SourceSkyCadObject, SkyCadConnection)

            If ReferenceConnection IsNot Nothing Then
                For Each ReferenceWire As SkyCadWire In ReferenceConnection.AssociatedWires(Nothing).List
                    Select Case True
                        Case ReferenceCable Is Nothing
                            ReferenceCable = ReferenceWire.ParentCable
                            SelectedWires.Add(ReferenceWire)
                        Case ReferenceWire.ParentCable Is ReferenceCable
                            SelectedWires.Add(ReferenceWire)
                        Case Else
                            Return False
                    End Select
                Next
            End If
        Next


        ' A single wire cannot form a group, and a cable already marked as twisted is not
        ' offered again.
        If SelectedWires.Count > 1 AndAlso ReferenceCable IsNot Nothing AndAlso ReferenceCable.TwistedGroup = False Then
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' Only grid rows are read and graphical items are ignored. Any error returns an empty
    ''' dictionary, never a partial one.
    ''' </summary>
    Protected Function GetSelectedTerminalJunctions() As SkyCadDictionary
        Dim ReturnDictionary As New SkyCadDictionary

        Try

            For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList

                Dim ReferenceRow As SkyCadGridRow = TryCast(Item, SkyCadGridRow)

                If ReferenceRow IsNot Nothing Then
                    Dim ReferenceJunction As SkyCadTerminalJunction = TryCast(ReferenceRow.SourceSkyCadObject, SkyCadTerminalJunction)

                    If ReferenceJunction IsNot Nothing Then
                        ReturnDictionary.Add(ReferenceJunction)
                    End If
                End If
            Next

        Catch ex As Exception
            ReturnDictionary = New SkyCadDictionary
        End Try

        Return ReturnDictionary
    End Function
    ''' <summary>
    ''' Only grid rows are read and graphical items are ignored. Any error returns an empty
    ''' dictionary, never a partial one.
    ''' </summary>
    Protected Function GetSelectedTerminals() As SkyCadDictionary

        Dim ReturnDictionary As New SkyCadDictionary

        Try

            For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList

                Dim ReferenceRow As SkyCadGridRow = TryCast(Item, SkyCadGridRow)

                If ReferenceRow IsNot Nothing Then
                    Dim ReferenceTerminal As SkyCadTerminal = TryCast(ReferenceRow.SourceSkyCadObject, SkyCadTerminal)

                    If ReferenceTerminal IsNot Nothing Then
                        ReturnDictionary.Add(ReferenceTerminal)
                    End If
                End If
            Next

        Catch ex As Exception
            ReturnDictionary = New SkyCadDictionary
        End Try

        Return ReturnDictionary
    End Function
    ''' <summary>
    ''' A terminal strip only when exactly one item is selected and it is a strip; otherwise
    ''' Nothing.
    ''' </summary>
    Protected Function GetSelectedTerminalStrip() As SkyCadTerminalStrip


        Dim ReturnDictionary As SkyCadTerminalStrip = Nothing

        Try

            If SelectedSkyCadUIItems.Count <> 1 Then Return Nothing

            Dim ReferenceItem As ISkyCadUIItem = SelectedSkyCadUIItems.InnerList(0)
            ReturnDictionary = TryCast(ReferenceItem.SourceSkyCadObject, SkyCadTerminalStrip)

        Catch ex As Exception
            ReturnDictionary = Nothing
        End Try

        Return ReturnDictionary
    End Function

    ''' <summary>
    ''' True only when every selected item is a work object showing its tag-frozen property.
    ''' With nothing selected the loop does not run, and the result is True.
    ''' </summary>
    Private Function AreSelectedObjectsTagFreezable() As Boolean
        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceWorkObject As SkyCadWorkObject = TryCast(Item.SourceSkyCadObject, SkyCadWorkObject)

            If ReferenceWorkObject Is Nothing OrElse ReferenceWorkObject.IsTagFrozenPropertyDisplayed = False Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns the shared strip of two or more selected terminals. Rows that are not terminals
    ''' are skipped, but any item that is neither a row nor a graphical editor item gives
    ''' Nothing. For example, two terminal rows on one strip plus a cable row give that strip,
    ''' and a single terminal row gives Nothing.
    ''' </summary>
    Protected Function GetCommonParentTerminalStripFromSelectedTerminals() As SkyCadTerminalStrip
        Dim CommonTerminalStrip As SkyCadTerminalStrip = Nothing
        Dim TerminalCount As Integer = 0

        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList

            Dim ReferenceRow As SkyCadGridRow = TryCast(Item, SkyCadGridRow)
            Dim ReferenceGraphicalItem As SkyCadGraphicalEditorItem = TryCast(Item, SkyCadGraphicalEditorItem)
            Dim ReferenceTerminal As SkyCadTerminal = Nothing

            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferenceTerminal = TryCast(ReferenceRow.SourceSkyCadObject, SkyCadTerminal)

                Case ReferenceGraphicalItem IsNot Nothing
                    Dim ReferenceItem As SkyCadGraphicalTerminalJunction = TryCast(Item.SourceSkyCadObject, SkyCadGraphicalTerminalJunction)
                    If ReferenceItem IsNot Nothing AndAlso ReferenceItem.RepresentedJunction IsNot Nothing Then
                        ReferenceTerminal = ReferenceItem.RepresentedJunction.ParentTerminal
                    End If
                Case Else
                    Return Nothing
            End Select


            If ReferenceTerminal IsNot Nothing Then
                TerminalCount += 1
                If CommonTerminalStrip Is Nothing Then
                    CommonTerminalStrip = ReferenceTerminal.ParentTerminalStrip
                Else
                    If ReferenceTerminal.ParentTerminalStrip IsNot CommonTerminalStrip Then Return Nothing
                End If
            End If
        Next

        If TerminalCount > 1 Then Return CommonTerminalStrip Else Return Nothing

    End Function

    ''' <summary>
    ''' Every selected item must resolve to a connector pin, and an empty selection gives False.
    ''' </summary>
    Private Function AreSelectedItemsConnectorPins() As Boolean
        If SelectedSkyCadUIItems.Count = 0 Then Return False

        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceRow As SkyCadGridRow = TryCast(Item, SkyCadGridRow)
            Dim ReferenceGraphicalItem As SkyCadGraphicalEditorItem = TryCast(Item, SkyCadGraphicalEditorItem)
            Dim ReferenceConnectorPin As SkyCadConnectorPin = Nothing

            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferenceConnectorPin = TryCast(ReferenceRow.SourceSkyCadObject, SkyCadConnectorPin)

                Case ReferenceGraphicalItem IsNot Nothing
                    Dim ReferenceItem As SkyCadGraphicalConnectorPin = TryCast(Item.SourceSkyCadObject, SkyCadGraphicalConnectorPin)

                    If ReferenceItem IsNot Nothing AndAlso ReferenceItem.RepresentedPin IsNot Nothing Then

                        ReferenceConnectorPin = ReferenceItem.RepresentedPin
                    End If
                Case Else
                    Return False
            End Select


            If ReferenceConnectorPin Is Nothing Then Return False

        Next

        Return True
    End Function

    ''' <summary>
    ''' Every item must resolve to a terminal. There is no empty check here, so an empty
    ''' selection gives True.
    ''' </summary>
    Private Function AreSelectedItemsTerminals() As Boolean
        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceRow As SkyCadGridRow = TryCast(Item, SkyCadGridRow)
            Dim ReferenceGraphicalItem As SkyCadGraphicalEditorItem = TryCast(Item, SkyCadGraphicalEditorItem)
            Dim ReferenceTerminal As SkyCadTerminal = Nothing

            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferenceTerminal = TryCast(ReferenceRow.SourceSkyCadObject, SkyCadTerminal)

                Case ReferenceGraphicalItem IsNot Nothing
                    Dim ReferenceItem As SkyCadGraphicalTerminalJunction = TryCast(Item.SourceSkyCadObject, SkyCadGraphicalTerminalJunction)
                    If ReferenceItem IsNot Nothing AndAlso ReferenceItem.RepresentedJunction IsNot Nothing Then
                        ReferenceTerminal = ReferenceItem.RepresentedJunction.ParentTerminal
                    End If
                Case Else
                    Return False
            End Select

            If ReferenceTerminal Is Nothing Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns True at the first terminal with more than one junction and False at the first
    ''' unsupported item, so list order decides which comes first.
    ''' </summary>
    Private Function AreSelectedTerminalsStacked() As Boolean
        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceRow As SkyCadGridRow = TryCast(Item, SkyCadGridRow)
            Dim ReferenceGraphicalItem As SkyCadGraphicalEditorItem = TryCast(Item, SkyCadGraphicalEditorItem)
            Dim ReferenceTerminal As SkyCadTerminal = Nothing

            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferenceTerminal = TryCast(ReferenceRow.SourceSkyCadObject, SkyCadTerminal)

                Case ReferenceGraphicalItem IsNot Nothing
                    Dim ReferenceItem As SkyCadGraphicalTerminalJunction = TryCast(Item.SourceSkyCadObject, SkyCadGraphicalTerminalJunction)
                    If ReferenceItem IsNot Nothing AndAlso ReferenceItem.RepresentedJunction IsNot Nothing Then
                        ReferenceTerminal = ReferenceItem.RepresentedJunction.ParentTerminal
                    End If
                Case Else
                    Return False
            End Select

            If ReferenceTerminal IsNot Nothing Then
                If ReferenceTerminal.Junctions.Count > 1 Then Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Takes any selected object that is a connection point, whether it came from a row or a
    ''' graphical item.
    ''' </summary>
    Protected Function GetSelectedConnectionPoints() As SkyCadDictionary

        Dim ReturnDictionary As New SkyCadDictionary


        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceConnectionPoint As SkyCadConnectionPoint = TryCast(Item.SourceSkyCadObject, SkyCadConnectionPoint)

            If ReferenceConnectionPoint IsNot Nothing Then
                ReturnDictionary.Add(ReferenceConnectionPoint)
            End If
        Next

        Return ReturnDictionary
    End Function
    ''' <summary>
    ''' When a graphical object is selected, the Paste item's callers are reduced to the active
    ''' view alone.
    ''' </summary>
    Protected Sub RemovePasteIfNeeded(ByRef UIMenuAndRibbonTemplate As SkyCadMenuAndRibbonTemplate)
        For IndexNumber As Integer = 0 To SelectedSkyCadUIItems.Count - 1
            Dim ReferenceGraphicalObject As SkyCadGraphicalObject = TryCast(SelectedSkyCadUIItems(IndexNumber).SourceSkyCadObject, SkyCadGraphicalObject)
            If ReferenceGraphicalObject IsNot Nothing Then
                Dim ReferenceCell As SkyCadGraphicalEditorItem = TryCast(SelectedSkyCadUIItems(IndexNumber), SkyCadGraphicalEditorItem)
                'We remove the paste command when a graphical object is selected in a view.
                Dim ReferenceRibbonItem As SkyCadRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Paste")
                If ReferenceRibbonItem IsNot Nothing Then
                    ReferenceRibbonItem.CallerObjects.Clear()
                    ReferenceRibbonItem.AddCallerObject(ActiveView)

                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The loop runs twice. The first pass sets Undo from the undo stack, and the lines at its
    ''' end switch to Redo and the redo stack for the second pass. An item missing from the
    ''' template is skipped.
    ''' </summary>
    Protected Sub SetUndoRedoStatuses(RibbonTemplate As SkyCadMenuAndRibbonTemplate)
        Dim UndoRibbonItem As SkyCadRibbonItem = RibbonTemplate.GetRibbonItemByFunctionCall("Undo")

        Dim UndoStackCount As Integer = SkyCadGlobalStuff.Session.UndoStackCount

        For iValue = 0 To 1
            If UndoRibbonItem IsNot Nothing Then
                If UndoStackCount = 0 Then
                    UndoRibbonItem.Enabled = False
                Else
                    UndoRibbonItem.Enabled = True
                End If
            End If

            UndoRibbonItem = RibbonTemplate.GetRibbonItemByFunctionCall("Redo")
            UndoStackCount = SkyCadGlobalStuff.Session.RedoStackCount
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Clears the view-activation and row-updating flags before the session decides whether the
    ''' call may start, and returns the session's answer unchanged.
    ''' </summary>
    Public Overridable Function InitialiseUserFunctionCall(FunctionCall As String, Optional SuspendRefresh As Boolean = False) As Boolean Implements ISkyCadUI.InitialiseUserFunctionCall
        ViewBeingActivated = False
        SkyCadGridRowExecutedQuery.UpdatingRows = False
        Return SkyCadSession.SharedInitialiseFunctionCall(FunctionCall, SuspendRefresh)
    End Function

    ''' <summary>
    ''' Ends the user action on this form before the session closes the call.
    ''' </summary>
    Public Overridable Sub CloseUserFunctionCall(FunctionCall As String, Optional ForceRefresh As Boolean = False) Implements ISkyCadMenuCaller.CloseUserFunctionCall, ISkyCadUI.CloseUserFunctionCall
        UserActionInProcess = False
        ViewBeingActivated = False
        SkyCadSession.SharedCloseFunctionCall(FunctionCall, ForceRefresh)
    End Sub

#Region "User selection related calls (Doesn't apply)"
#Region "Item selection"
    ''' <summary>
    ''' Adds an item to the selection and brings the UI in line with it. Undo and redo click
    ''' flags are reset before the Nothing check, so even an empty call clears them. The order
    ''' matters: the item is added, Shift fills the range, rows are sorted by position, and only
    ''' then are the views, fallback item, option highlights and ribbon updated from the final
    ''' selection.
    ''' </summary>
    Public Overridable Sub AddToSelectedItems(Item As ISkyCadUIItem, Optional SkipSetRibbon As Boolean = False, Optional DontClearSelection As Boolean = False, Optional FromMultiSelection As Boolean = False) Implements ISkyCadUI.AddToSelectedItems

        'We reset item clicked related variables.
        SkyCadGlobalStuff.Session.ResetUndoAndRedoClickedFlags()


        If Item Is Nothing Then Exit Sub


        'We display current view before adding the item to the colleciton
        Dim CurrentView As ISkyCadView = Nothing
        If SelectedSkyCadUIItems.Count > 0 Then
            Try
                CurrentView = SelectedSkyCadUIItems(0).GetView
            Catch ex2 As Exception
                CurrentView = ActiveView
            End Try
        End If

        Dim ShiftKeyDown As Boolean = My.Computer.Keyboard.ShiftKeyDown
        Dim CtrlKeyDown As Boolean = My.Computer.Keyboard.CtrlKeyDown


        If DontClearSelection = False Then
            ' Shift or Ctrl extends the selection instead of replacing it, except while a view
            ' is being activated.
            If (ShiftKeyDown Or CtrlKeyDown) AndAlso ViewBeingActivated = False Then DontClearSelection = True
        End If

        SelectedSkyCadUIItems.Add(Item, DontClearSelection Or FromMultiSelection)

        ' Shift filling reads the list after the add, so the new item takes part in the range.
        MultiSelectBasedOnShiftKeyPressed(ShiftKeyDown)

        SortSelectedItemsBasedOnRowPositions(ShiftKeyDown)


        Try
            ' The view is read from the first item after any fill and sort. ActiveView is the
            ' fallback when that item cannot give one.
            CurrentView = SelectedSkyCadUIItems(0).GetView

        Catch ex2 As Exception
            CurrentView = ActiveView
        End Try

        ' With SkipSetRibbon set, the opened views are not invalidated here, and the status
        ' bar, active view and ribbon are not updated below.
        If SkipSetRibbon = False Then SkyCadGlobalStuff.Session.InvalidateAllOpenedUIViews()

        SetAlternativeSelectedItem(Item)
        ' Highlight maps depend on the selection, so they are rebuilt after each change while
        ' option highlighting is on.
        If OptionsHighlighted Then SetHighlightPerOption()

        If SkipSetRibbon = False Then SetUIAfterMultiSelect(Item, CurrentView)
    End Sub

    ''' <summary>
    ''' The kind of the first listed item chooses between cell and row range filling. Other
    ''' kinds get no fill.
    ''' </summary>
    Private Sub MultiSelectBasedOnShiftKeyPressed(ShiftKeyDown As Boolean)
        If ShiftKeyDown = False Then Exit Sub


        ' A range needs two ends, so with fewer than two items the selection is left as it is.
        If SelectedSkyCadUIItems.Count < 2 Then Exit Sub

        If SelectedSkyCadUIItems.Count = 0 Then Exit Sub

        Dim ReferenceCell As SkyCadGridCell = TryCast(SelectedSkyCadUIItems.InnerList(0), SkyCadGridCell)
        Dim ReferenceRow As SkyCadGridRow = TryCast(SelectedSkyCadUIItems.InnerList(0), SkyCadGridRow)

        Select Case True
            Case ReferenceCell IsNot Nothing
                MultiSelectCellsUsingSHIFT(ReferenceCell)

            Case ReferenceRow IsNot Nothing
                MultiSelectRowsUsingSHIFT()

        End Select
    End Sub

    ''' <summary>
    ''' Fills the gap between selected rows. Every selected item must be a row of one executed
    ''' query, otherwise nothing is added. Rows are ordered by their Top pixel position: with
    ''' rows at Top 40 and 100 selected, unselected rows at 60 and 80 are added.
    ''' </summary>
    Private Sub MultiSelectRowsUsingSHIFT()
        Try
            Dim ReferenceParentQuery As SkyCadGridRowExecutedQuery = Nothing

            For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
                Dim ReferenceRow As SkyCadGridRow = TryCast(Item, SkyCadGridRow)

                If ReferenceRow Is Nothing Then Exit Sub

                If ReferenceParentQuery Is Nothing Then
                    ReferenceParentQuery = ReferenceRow.ParentQuery
                Else
                    If ReferenceRow.ParentQuery Is ReferenceParentQuery = False Then Exit Sub
                End If
            Next

            Dim FirstTopY = -1
            Dim LastTopY As Integer = -1

            For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
                Dim ReferenceGridrow As SkyCadGridRow = TryCast(Item, SkyCadGridRow)

                If FirstTopY = -1 Then
                    FirstTopY = ReferenceGridrow.Top
                Else
                    If ReferenceGridrow.Top < FirstTopY Then FirstTopY = ReferenceGridrow.Top
                End If

                If LastTopY = -1 Then
                    LastTopY = ReferenceGridrow.Top
                Else
                    If ReferenceGridrow.Top > LastTopY Then LastTopY = ReferenceGridrow.Top
                End If
            Next

            For Each ReferenceInwardRow As SkyCadGridRow In ReferenceParentQuery.Rows
                If ReferenceInwardRow.Selected = False Then
                    ' Both bounds are strict, so only rows lying between the outermost
                    ' selected rows are added.
                    If ReferenceInwardRow.Top > FirstTopY And ReferenceInwardRow.Top < LastTopY Then
                        SelectedSkyCadUIItems.Add(ReferenceInwardRow, True)
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub MultiSelectCellsUsingSHIFT(SelectedCell As SkyCadGridCell)
        Try
            If SelectedCell Is Nothing OrElse SelectedCell.ParentRow Is Nothing OrElse SelectedCell.ParentRow.ParentQuery Is Nothing Then Exit Sub
            If SelectedCell.Column Is Nothing Then Exit Sub
            'First we compare cells to validate the ability to iterate through cells right away.


            Select Case True
                ' Grid layouts fill along a column; every other row display type goes to the
                ' tree-view handler.
                Case SelectedCell.ParentRow.ParentQuery.RowDisplayType = SkyCadGridRowExecutedQuery.RowDisplayTypes.GridRow
                    MultiSelectCellsUsingShiftForGridRowMode(SelectedCell)
                Case Else
                    MultiSelectCellsUsingShiftForTreeViewMode(SelectedCell)

            End Select

        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Extends a cell selection down one column, so every selected cell must share
    ''' SelectedCell's column. The walk starts at the cell after SelectedCell and stops at the
    ''' next cell that is already selected. For example, with cells 2 and 6 selected and cell 2
    ''' listed first, cells 3, 4 and 5 are added. When SelectedCell is the lower end, no
    ''' selected cell follows it, and the walk runs to the last cell of the column.
    ''' </summary>
    Private Sub MultiSelectCellsUsingShiftForGridRowMode(SelectedCell As SkyCadGridCell)
        Try

            If SelectedCell.Column Is Nothing Then Exit Sub
            'First we compare cells to validate the ability to iterate through cells right away.
            For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
                Dim ReferenceCell As SkyCadGridCell = TryCast(Item, SkyCadGridCell)

                If ReferenceCell Is Nothing Then
                    Exit Sub
                Else
                    If ReferenceCell Is SelectedCell = False Then
                        If ReferenceCell.Column Is SelectedCell.Column = False Then Exit Sub
                    End If
                End If
            Next

            Dim StartingCellIndex As Integer = SelectedCell.Column.Cells.IndexOf(SelectedCell)

            For Counter = StartingCellIndex + 1 To SelectedCell.Column.Cells.Count - 1 Step 1
                Dim ReferenceCell As SkyCadGridCell = SelectedCell.Column.Cells.Item(Counter)
                If ReferenceCell.Selected = True Then Exit Sub
                SelectedSkyCadUIItems.Add(ReferenceCell, True)
            Next


        Catch ex As Exception

        End Try
    End Sub

    Private Sub MultiSelectCellsUsingShiftForTreeViewMode(SelectedCell As SkyCadGridCell)

    End Sub


    ''' <summary>
    ''' Reorders a selection made only of grid rows, from top to bottom by pixel Top. Without
    ''' Shift, a row query can opt out through SkipSelectedRowSorting, and a row with no source
    ''' query is left unsorted.
    ''' </summary>
    Private Sub SortSelectedItemsBasedOnRowPositions(ShiftKeyDown As Boolean)
        If SelectedSkyCadUIItems.Count < 2 Then Exit Sub

        Dim ReferenceRow As SkyCadGridRow = Nothing

        For Each ReferenceItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList

            ReferenceRow = TryCast(ReferenceItem, SkyCadGridRow)

            If ReferenceRow Is Nothing Then Exit Sub
        Next

        ' ReferenceRow is the last row from the check above, and its query stands for the
        ' whole selection.
        If ShiftKeyDown = False AndAlso (ReferenceRow.ParentQuery.SourceQuery Is Nothing OrElse ReferenceRow.ParentQuery.SourceQuery.SkipSelectedRowSorting = True) Then Exit Sub

        Dim HighestRowtop As Integer = -1
        Dim LowestRowTop As Integer = -1

        For Each ReferenceItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            ReferenceRow = TryCast(ReferenceItem, SkyCadGridRow)

            If HighestRowtop = -1 Then
                HighestRowtop = ReferenceRow.Top
            Else
                If ReferenceRow.Top < HighestRowtop Then HighestRowtop = ReferenceRow.Top
            End If


            If LowestRowTop = -1 Then
                LowestRowTop = ReferenceRow.Top
            Else
                If ReferenceRow.Top > LowestRowTop Then LowestRowTop = ReferenceRow.Top
            End If

        Next


        Dim ReferenceSortedList As New SortedList(Of Integer, ISkyCadUIItem)

        For Each ReferenceItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            ReferenceRow = TryCast(ReferenceItem, SkyCadGridRow)

            ' Keys are Top values, so among rows sharing a Top only the first one met is kept.
            ' The others are not re-added and leave the selection.
            If ReferenceSortedList.ContainsKey(ReferenceRow.Top) = False Then ReferenceSortedList.Add(ReferenceRow.Top, ReferenceRow)
        Next

        ' The list is cleared and rebuilt from the sorted rows, so the selection order becomes
        ' ascending Top order.
        SelectedSkyCadUIItems.Clear()
        For Each ReferenceSortedItem In ReferenceSortedList
            SelectedSkyCadUIItems.Add(ReferenceSortedItem.Value, True)
        Next
    End Sub
    ''' <summary>
    ''' False when either object's ID appears on the other's hierarchical path, that is, when
    ''' one lies above the other in the hierarchy.
    ''' </summary>
    Private Function IsObjectSelectionCompatibleWithSelectedObjects(Item As ISkyCadUIItem) As Boolean
        Dim SourceDictionary As SkyCadDictionary = Item.SourceSkyCadObject.HierarchicalPathByObjects()

        For Each Selecteditem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim TargetDictionary As SkyCadDictionary = Selecteditem.SourceSkyCadObject.HierarchicalPathByObjects()

            If TargetDictionary.ContainsKey(Item.SourceSkyCadObject.ID) Or SourceDictionary.ContainsKey(Selecteditem.SourceSkyCadObject.ID) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' The active view is set before the ribbon is rebuilt, because GetRibbonTemplate asks
    ''' ActiveView for its own items.
    ''' </summary>
    Public Sub SetUIAfterMultiSelect(Item As ISkyCadUIItem, CurrentView As ISkyCadView) Implements ISkyCadUI.SetUIAfterMultiSelect

        Statusbar.LastSelectedItem = Item
        SetActiveView(CurrentView)
        SetRibbon()
        InvalidateViews()

    End Sub
    ''' <summary>
    ''' The fallback is always the main tree's root row while its object is valid, otherwise
    ''' Nothing. Any error, such as a missing tree, also gives Nothing.
    ''' </summary>
    Protected Overridable Sub SetAlternativeSelectedItem(CurrentlySelectedItem As ISkyCadUIItem)
        Try
            If MainView IsNot Nothing Then
                If MainView.TreeView.RootRow.SourceSkyCadObject.IsValid = True Then
                    AlternativeSelectedItem = MainView.TreeView.RootRow
                Else
                    AlternativeSelectedItem = Nothing
                End If
            End If
        Catch ex As Exception
            AlternativeSelectedItem = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Drops every selected item whose object is SourceObject, and also any item that has lost
    ''' its object. Walking backwards keeps the indexes still to be visited valid while items
    ''' are removed. Graphical editor items also get their own Remove call.
    ''' </summary>
    Public Sub RemoveFromSelectedItems(SourceObject As SkyCadObject, Optional FromMultiSelect As Boolean = False)
        Try

            For i = _SelectedSkyCadIUItems.Count - 1 To 0 Step -1
                Dim ReferenceItem As ISkyCadUIItem = _SelectedSkyCadIUItems(i)
                If ReferenceItem.SourceSkyCadObject Is SourceObject OrElse ReferenceItem.SourceSkyCadObject Is Nothing Then
                    _SelectedSkyCadIUItems.Remove(ReferenceItem)

                    Dim ReferenceGraphicalEditorItem As SkyCadGraphicalEditorItem = TryCast(ReferenceItem, SkyCadGraphicalEditorItem)

                    If ReferenceGraphicalEditorItem IsNot Nothing Then
                        ReferenceGraphicalEditorItem.Remove()
                    End If

                End If
            Next

            ' An emptied selection falls back to the alternative item, so the form is not left
            ' with nothing selected.
            If _SelectedSkyCadIUItems.Count = 0 Then AddToSelectedItems(AlternativeSelectedItem)

        Catch ex As Exception

        End Try

        ' Multi-select callers and a suspended refresh skip the ribbon rebuild. It still runs
        ' when the removal above failed.
        If FromMultiSelect = False AndAlso SkyCadGlobalStuff.Session.SuspendRefresh = False Then
            SetRibbon()
        End If
    End Sub
#End Region
#End Region

#Region "Session call"


    Public Sub SetRibbon() Implements ISkyCadUI.SetRibbon


        Dim ReferenceRibbonTemplet As SkyCadMenuAndRibbonTemplate = Nothing
        Try
            ReferenceRibbonTemplet = GetRibbonTemplate()
            ReferenceRibbonTemplet.InitialiseRibbonDisplay()
        Catch ex As Exception

            If ReferenceRibbonTemplet IsNot Nothing Then
                Try
                    ReferenceRibbonTemplet.InitialiseRibbonDisplay()
                Catch ex2 As Exception

                End Try
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Skipped entirely while a threaded process runs. Otherwise stale items are pruned from
    ''' the selection before the form repaints. The shortcut overlay is shown while the
    ''' keyboard-shortcut ribbon item is selected.
    ''' </summary>
    Public Overrides Sub Refresh()

        If SkyCadThreadingProcess.ThreadingInProcess Then Exit Sub

        RefreshSelectedObjects()


        MyBase.Refresh()

        If DarkScreen IsNot Nothing AndAlso FormRibbon IsNot Nothing AndAlso FormRibbon.RibbonTemplate IsNot Nothing Then
            Dim ReferenceRibbonItem As SkyCadRibbonItem = FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("DefineKeyBoardShortCut")

            If ReferenceRibbonItem IsNot Nothing AndAlso ReferenceRibbonItem.Status = SkyCadRibbonItem.Statuses.Selected Then
                DarkScreen.Visible = True
                ' The overlay starts under the ribbon, so the ribbon stays visible for
                ' choosing the button to bind, as the overlay text asks.
                DarkScreen.Top = FormRibbon.Bottom
                DarkScreen.Left = 0
                DarkScreen.Width = Me.Width
                DarkScreen.Height = Me.Height
                DarkScreen.BringToFront()
            Else
                DarkScreen.Visible = False
            End If

        End If
    End Sub


    ''' <summary>
    ''' The response text is compared trimmed and in upper case. CANCEL, YES and NO map to their
    ''' results; anything else, an empty response included, gives OK.
    ''' </summary>
    Public Function ShowMessage(MessageText As String, Buttons As MessageBoxButtons, Icon As MessageBoxIcon) As DialogResult Implements ISkyCadUI.ShowMessage
        Dim ReferenceMessageBox As New SkyCadMessageBox(MessageText, Buttons, Icon)
        ReferenceMessageBox.ShowDialog()

        Dim ResponseString As String = ReferenceMessageBox.Response


        Select Case ResponseString.Trim.ToUpper
            Case "CANCEL"
                Return DialogResult.Cancel
            Case "YES"
                Return DialogResult.Yes
            Case "NO"
                Return DialogResult.No

        End Select

        Return DialogResult.OK
    End Function

    Public Function ShowMessage(Message As SkyCadMessage) As String Implements ISkyCadUI.ShowMessage
        Dim ReturnString As String = ""
        ' A message whose "Got it!" was clicked once is not shown again and returns an empty
        ' string. The response must equal that text exactly.
        If Message.GotItClicked = False Then
            Dim ReferenceMessageBox As New SkyCadMessageBox(Message)
            ReferenceMessageBox.ShowDialog()

            ReturnString = ReferenceMessageBox.Response
            ReferenceMessageBox.Close()
            If ReturnString = "Got it!" Then Message.GotItClicked = True
        End If

        Return ReturnString
    End Function

    Public Function ShowMessage(MessageText As String, TutorialID As String) As String Implements ISkyCadUI.ShowMessage
        Dim ReturnString As String = ""


        Dim ReferenceMessageBox As New SkyCadMessageBox(MessageText, TutorialID)
        ReferenceMessageBox.ShowDialog()

        ReturnString = ReferenceMessageBox.Response
        ReferenceMessageBox.Close()


        Return ReturnString
    End Function

    Public Function ShowMessage(MessageText As String, Buttons As List(Of String), Icon As MessageBoxIcon) As String Implements ISkyCadUI.ShowMessage
        Dim ReturnString As String = ""

        Dim ReferenceMessageBox As New SkyCadMessageBox(MessageText, Buttons, Icon)
        ReferenceMessageBox.ShowDialog()

        ReturnString = ReferenceMessageBox.Response
        ReferenceMessageBox.Close()


        Return ReturnString
    End Function

    Public Function ShowMessage(RibbonItem As SkyCadRibbonItem) As DialogResult Implements ISkyCadUI.ShowMessage
        Dim ReferenceMessageBox As New SkyCadMessageBox(RibbonItem)
        ReferenceMessageBox.ShowDialog()

        Dim ResponseString As String = ReferenceMessageBox.Response
        Dim KeyBoardShortCuts As HashSet(Of Keys) = ReferenceMessageBox.GetPressedKeys

        ReferenceMessageBox.Close()


        Select Case ResponseString.Trim.ToUpper
            Case "CANCEL"
                Return DialogResult.Cancel
            Case "YES"
                Return DialogResult.Yes
            Case "NO"
                Return DialogResult.No

        End Select


        ' Reached only on a response other than Cancel, Yes or No. The keys pressed in the
        ' dialog replace the stored shortcut, and an empty set leaves the entry with no keys.
        SetKeyBoardShortCutForFunctionCall(RibbonItem.FunctionCall, KeyBoardShortCuts)


        Return DialogResult.OK
    End Function

    Public Function ShowMessage(GraphicalObject As SkyCadGraphicalObject, ReferencedUI As ISkyCadUI) As DialogResult Implements ISkyCadUI.ShowMessage
        ' Shortcuts for graphical objects are keyed by catalogue ID, so an object without one
        ' gets Cancel and no dialog.
        If GraphicalObject Is Nothing OrElse GraphicalObject.CatalogueIDProperty Is Nothing Then Return DialogResult.Cancel
        Dim CatalogueID As String = GraphicalObject.CatalogueIDProperty.GetValue(GraphicalObject).Trim

        If CatalogueID = "" Then Return DialogResult.Cancel

        Dim ReferenceMessageBox As New SkyCadMessageBox(GraphicalObject, ReferencedUI)
        ReferenceMessageBox.ShowDialog()

        Dim ResponseString As String = ReferenceMessageBox.Response
        Dim KeyBoardShortCuts As HashSet(Of Keys) = ReferenceMessageBox.GetPressedKeys

        ReferenceMessageBox.Close()


        Select Case ResponseString.Trim.ToUpper
            Case "CANCEL"
                Return DialogResult.Cancel
            Case "YES"
                Return DialogResult.Yes
            Case "NO"
                Return DialogResult.No

        End Select


        ' This key must match the one GetShortCutLabelForGraphicalObject builds.
        SetKeyBoardShortCutForFunctionCall("SelectLibraryThumbnail:" & CatalogueID, KeyBoardShortCuts)


        Return DialogResult.OK

    End Function
    ''' <summary>
    ''' Returns Nothing when the dialog ends with anything other than OK. CreateComponentClass
    ''' treats that the same as a blank name.
    ''' </summary>
    Public Function GetUserInput_OLD(MessageText As String, DefaultResponse As String, Buttons As MessageBoxButtons, Icon As MessageBoxIcon) As String
        Dim UserInputReturnValue As String = Nothing
        Dim FrmUserInput As New InputDialogLibrary.frmUserInput


        FrmUserInput.lblQuestion.Text = MessageText
        FrmUserInput.Text = "SkyCAD Electrical"
        FrmUserInput.AllowEmptyString = False
        FrmUserInput.txtStringInput.Text = DefaultResponse

        If FrmUserInput.ShowDialog() = DialogResult.OK Then
            UserInputReturnValue = FrmUserInput.TextValue
        End If


        Return UserInputReturnValue
    End Function
    Private Function GetUserInput(MessageText As String, DefaultResponse As String, Buttons As MessageBoxButtons, Icon As MessageBoxIcon) As String Implements ISkyCadUI.GetUserInput
        Return GetUserInput_OLD(MessageText, DefaultResponse, Buttons, Icon)
    End Function

    ''' <summary>
    ''' Returns an empty string on cancel. The starting path is used only when it names an
    ''' existing folder.
    ''' </summary>
    Public Function BrowseForFolder(Optional SelectedPath As String = "", Optional Prompt As String = "", Optional AllowCreate As Boolean = True) As String Implements ISkyCadUI.BrowseForFolder
        Dim ReturnValue As String = ""
        If Prompt.Trim = "" Then Prompt = "Please select the proper folder..."
        Dim ReferenceDialog As New System.Windows.Forms.FolderBrowserDialog
        ReferenceDialog.RootFolder = System.Environment.SpecialFolder.MyComputer
        ReferenceDialog.Description = Prompt
        If AllowCreate Then ReferenceDialog.ShowNewFolderButton = True

        If SelectedPath.Trim <> "" Then
            If IO.Directory.Exists(SelectedPath) Then
                ReferenceDialog.SelectedPath = SelectedPath

            End If
        End If

        If ReferenceDialog.ShowDialog <> DialogResult.Cancel Then
            ReturnValue = ReferenceDialog.SelectedPath
        End If

        ReferenceDialog.Dispose()

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Modal: refresh is unsuspended while the dialog is open and the caller's setting is
    ''' restored afterwards. A cancel returns Nothing and sets CancelClicked. Value holders are
    ''' swapped for their parent objects unless AllowPropertySelection is set. Non-modal: the
    ''' form is shown and an empty list returns at once, with CancelClicked untouched.
    ''' </summary>
    Public Function ShowExplorer(RootObject As SkyCadObject, ViewSetup As SkyCadInterfaces.SkyCadViewSetups, Optional TreeViewSetup As SkyCadInterfaces.TreeViewSetups = SkyCadInterfaces.TreeViewSetups.SelectedItemAndChildren, Optional EditProperty As String = "", Optional DefaultQuery As SkyCadExplorerQuery = Nothing, Optional ModalView As Boolean = False, Optional ActiveTab As String = "", Optional DefaultSelectAll As Boolean = False, Optional AllowPropertySelection As Boolean = False, Optional ByRef CancelClicked As Boolean = False, Optional CancelSelectOnDoubleClick As Boolean = False) As List(Of SkyCadObject) Implements ISkyCadUI.ShowExplorer
        Dim ReferenceForm As SkyCadExplorerForm
        Dim ReturnList As New List(Of SkyCadObject)

        Dim ReferenceSuspendRefresh As Boolean = SkyCadGlobalStuff.Session.SuspendRefresh


        ReferenceForm = New SkyCadExplorerForm(RootObject, ViewSetup, TreeViewSetup, EditProperty, DefaultQuery, ActiveTab, DefaultSelectAll, ModalView)


        If ModalView = True Then
            SkyCadGlobalStuff.Session.SuspendRefresh = False
            ReferenceForm.CancelSelectOnDoubleClick = CancelSelectOnDoubleClick
            ReferenceForm.ShowDialog()
            If ReferenceForm.SelectionCancelled = False Then
                ReturnList = ReferenceForm.GetSelectedSkyCadObjects()
            Else
                ReturnList = Nothing
                CancelClicked = True
            End If


            If ReturnList IsNot Nothing AndAlso ReturnList.Count > 0 Then
                If AllowPropertySelection Then

                Else
                    ' Only the first selected object's kind is tested to decide the swap for
                    ' the whole list.
                    If TypeOf (ReturnList(0)) Is ISkyCadValueHolder Then
                        ReturnList = ReferenceForm.GetParentOfSelectedValueHolders
                    End If
                End If
            End If

            ReferenceForm.Close()

            SkyCadGlobalStuff.Session.SuspendRefresh = ReferenceSuspendRefresh
        Else
            ReferenceForm.Show()
        End If

        Return ReturnList
    End Function

    ''' <summary>
    ''' Returns None when the selector is cancelled.
    ''' </summary>
    Public Function ShowPLCBlockPerModulesSelector() As SkyCadPLCModule.BlocksPerModule Implements ISkyCadUI.ShowPLCBlockPerModulesSelector
        Dim ReturnValue As SkyCadPLCModule.BlocksPerModule = SkyCadPLCModule.BlocksPerModule.None
        Dim ReferenceSelector As New SkyCadPLCBlocksPerModuleSelector

        ReferenceSelector.ShowDialog()

        If ReferenceSelector.CancelClicked = True Then
            ReferenceSelector.Close()
        Else
            ReturnValue = ReferenceSelector.SelectedBlocksPerModule

            ReferenceSelector.Close()
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Function used to initialise view after explorer is closed and ensure all items are defined, and initialised accordingly
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RefreshSelectedObjects()


        ' Walks backwards so that removals do not skip items. An item with no object is
        ' dropped as well as one whose object no longer refreshes.
        For IndexNumber As Integer = _SelectedSkyCadIUItems.Count - 1 To 0 Step -1
            Dim ReferenceUIItem As ISkyCadUIItem = _SelectedSkyCadIUItems.Item(IndexNumber)

            If ReferenceUIItem.SourceSkyCadObject IsNot Nothing Then
                Dim RefreshedSkyCadObject As SkyCadObject = ReferenceUIItem.SourceSkyCadObject.RefreshObject

                If RefreshedSkyCadObject Is Nothing Then
                    'If refresh returns nothing, it means that the selected object is no longer valid
                    SelectedSkyCadUIItems.Remove(ReferenceUIItem)

                End If
            Else
                SelectedSkyCadUIItems.Remove(ReferenceUIItem)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Function used to ensure an object is selected in UI through process and interventions
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EnsureAnObjectIsSelected() Implements ISkyCadUI.EnsureAnObjectIsSelected
        If SelectedSkyCadUIItems.Count = 0 Then
            AddToSelectedItems(AlternativeSelectedItem)
        End If
    End Sub
    ''' <summary>
    ''' Both grid ribbon items must be set before this runs; unlike ShowGrid, there is no
    ''' Nothing check here. When initialising, both take the session's default grid display.
    ''' </summary>
    Public Sub SetShowGridRibbonItemStatus(ShouldInitialseGridDisplay As Boolean) Implements ISkyCadUI.SetShowGridRibbonItemStatus
        If ShouldInitialseGridDisplay = True Then

            Select Case SkyCadGlobalStuff.Session.DefaultGridDisplay
                Case SkyCadSession.GridDisplayStatuses.MainGridOnly
                    GraphicalDisplayShowOrHideGridRibbonItem.Status = SkyCadRibbonItem.Statuses.Selected
                    GraphicalDisplayShowOrHideSubGridRibbonItem.Status = SkyCadRibbonItem.Statuses.Unselected
                Case SkyCadSession.GridDisplayStatuses.SubGridOlny
                    GraphicalDisplayShowOrHideGridRibbonItem.Status = SkyCadRibbonItem.Statuses.Unselected
                    GraphicalDisplayShowOrHideSubGridRibbonItem.Status = SkyCadRibbonItem.Statuses.Selected
                Case SkyCadSession.GridDisplayStatuses.None
                    GraphicalDisplayShowOrHideGridRibbonItem.Status = SkyCadRibbonItem.Statuses.Unselected
                    GraphicalDisplayShowOrHideSubGridRibbonItem.Status = SkyCadRibbonItem.Statuses.Unselected
            End Select
        End If

        ' ShowGrid reads this same item's status, so this step writes back the status it has
        ' just read.
        Select Case ShowGrid
            Case True

                GraphicalDisplayShowOrHideGridRibbonItem.Status = SkyCadRibbonItem.Statuses.Selected
            Case Else
                GraphicalDisplayShowOrHideGridRibbonItem.Status = SkyCadRibbonItem.Statuses.Unselected
        End Select
    End Sub
    Public Overridable Sub SetActiveView(CurrentView As ISkyCadView) Implements ISkyCadUI.SetActiveView
        _ActiveView = CurrentView
    End Sub
    Public Function IsObjectSelected(CurrentObject As SkyCadObject) As Boolean
        For Each ReferenceItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            If ReferenceItem.SourceSkyCadObject Is CurrentObject Then
                Return True
            End If
        Next

        Return False
    End Function


#Region "Icons Related"
    Private Shared _StandardUIIcons As New Dictionary(Of String, Image)
    Private Shared _DarkModeUIIcons As New Dictionary(Of String, Image)
    ''' <summary>
    ''' The icon dictionaries are shared, so images load once per process. The standard and dark
    ''' sets are both filled in one pass, so the guard holds whichever mode is active. Only
    ''' image resources with string keys are kept, read from the current culture's resource set
    ''' with parent cultures as fallback.
    ''' </summary>
    Private Sub LoadUIIcons()
        If UIIcons.Count > 0 Then Exit Sub


        'Before proceeding, let's scan all resources to adjust icon file names
        Dim resourceSet As System.Resources.ResourceSet = My.Resources.ResourceManager.GetResourceSet(System.Globalization.CultureInfo.CurrentCulture, True, True)

        For Each entry As System.Collections.DictionaryEntry In resourceSet.OfType(Of Object)()
            'We first extract the image
            Dim ReferenceImage As Image = TryCast(entry.Value, Image)

            If ReferenceImage Is Nothing Then Continue For

            Dim ReferenceKey As String = TryCast(entry.Key, String)

            If ReferenceKey IsNot Nothing Then
                _StandardUIIcons.Add(ReferenceKey, ReferenceImage)
            End If
        Next

        InitialiseDarkModeIcons()
    End Sub
#End Region

#Region "Function related to form control"

    Public Overridable Shadows Sub Close()
        MyBase.Close()
    End Sub

    ''' <summary>
    ''' Clears held keys, any terminal strip layout in progress on opened work objects, and the
    ''' navigation source, then resumes refresh. The navigation source is cleared on the
    ''' session's active UI, which need not be this form.
    ''' </summary>
    Public Overridable Sub SetToIdle(Optional SelectActiveTab As Boolean = True, Optional CloseGraphicalEditorUserFunctionCallRequired As Boolean = True) Implements ISkyCadUI.SetToIdle
        Statusbar.LastIdleFunction = ""
        PressedKeys.Clear()

        For Each ReferenceWorkObject As SkyCadWorkObject In SkyCadGlobalStuff.Session.OpenedWorkObjects(Nothing).List
            ReferenceWorkObject.TerminalStripBeingLayedOut = Nothing
        Next

        SkyCadGlobalStuff.Session.ActiveUI.SourceNavigationObject = Nothing


        SkyCadGlobalStuff.Session.SuspendRefresh = False
    End Sub
    Public Overridable Sub SelectLastCreatedObject() Implements ISkyCadUI.SelectLastCreatedObject

    End Sub
    Public Overridable Sub ResetIdleFunctions() Implements ISkyCadUI.ResetIdleFunctions
        FormRibbon.ResetIdleFunctions()
    End Sub

#End Region


    Public Sub InvalidateStatusBar() Implements ISkyCadUI.InvalidateStatusBar
        Statusbar.Invalidate()
    End Sub

    Public Sub SetLastMouseCoordinate(CurrentMouseCoordinates As Point) Implements ISkyCadUI.SetLastMouseCoordinate
        Statusbar.LastAdjustedMousePosition = CurrentMouseCoordinates
    End Sub
    Public Sub SetLastZoomRatio(ZoomRatio As Single) Implements ISkyCadUI.SetLastZoomRatio
        Statusbar.LastZoomRatio = ZoomRatio
    End Sub
    Public Sub SetLastIdleFunction(FunctionCall As String) Implements ISkyCadUI.SetLastIdleFunction
        Statusbar.LastIdleFunction = FunctionCall
    End Sub

#End Region

#Region "Common Dialogue Ribbon items related"


#Region "Get UserInput/Browse File folder"

    Public Function GetUserInput(RootObject As SkyCadObject, DefaultQuery As SkyCadExplorerQuery, Optional Prompt As String = "Enter value:", Optional DefaultValue As String = "") As String Implements ISkyCadUI.GetUserInput
        Dim UserInputReturnValue As String = Nothing
        Dim ReferenceForm As New SkyCadExplorerForm(RootObject, DefaultQuery, Prompt, DefaultValue)
        ReferenceForm.ShowDialog()

        If ReferenceForm.SelectionCancelled = False Then
            UserInputReturnValue = ReferenceForm.UserInputReturnValue
        End If

        ReferenceForm.Close()

        Return UserInputReturnValue
    End Function

    Public Function ShowOpenFileDialog(DefaultDirectory As String, Optional DefaultFileName As String = "", Optional ExtensionFilter As String = "") As String Implements ISkyCadUI.ShowOpenFileDialog
        Dim ReferenceDialog As New OpenFileDialog
        Dim ReturnValue As String = Nothing


        ReferenceDialog.FileName = DefaultFileName
        ReferenceDialog.InitialDirectory = DefaultDirectory

        If ExtensionFilter <> "" Then
            ReferenceDialog.Filter = ExtensionFilter
        End If

        If ReferenceDialog.ShowDialog(Me) <> DialogResult.Cancel Then
            ReturnValue = ReferenceDialog.FileName
        End If

        Return ReturnValue
    End Function

    Public Function ShowSaveAsFileDialog(DefaultDirectory As String, Optional DefaultFileName As String = "", Optional ExtensionFilter As String = "") As String Implements ISkyCadUI.ShowSaveAsFileDialog
        Dim ReferenceDialog As New SaveFileDialog
        If ExtensionFilter <> "" Then
            ReferenceDialog.Filter = ExtensionFilter
        Else
            ReferenceDialog.Filter = "SkyCAD Files (*.SkyCadFile)|*.SkyCadFile"
        End If

        Dim ReturnValue As String = Nothing


        ReferenceDialog.FileName = DefaultFileName
        ReferenceDialog.InitialDirectory = DefaultDirectory

        If ReferenceDialog.ShowDialog(Me) <> DialogResult.Cancel Then
            ReturnValue = ReferenceDialog.FileName
        End If

        Return ReturnValue
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Delegates to the first editor form among the opened UIs, and returns an empty string
    ''' when there is none.
    ''' </summary>
    Public Overridable Function GetUIStatsForWorkObject(WorkObject As SkyCadWorkObject) As String Implements ISkyCadUI.GetUIStatsForWorkObject
        For Each ReferenceObject As ISkyCadUI In SkyCadGlobalStuff.Session.OpenedUIs
            Dim ReferenceSkyCadMDIChildEditor As SkyCadEditorForm = TryCast(ReferenceObject, SkyCadEditorForm)

            If ReferenceSkyCadMDIChildEditor IsNot Nothing Then
                Return ReferenceSkyCadMDIChildEditor.GetUIStatsForWorkObject(WorkObject)
            End If

        Next

        Return ""
    End Function

    ''' <summary>
    ''' Only the first editor form among the opened UIs receives the stats.
    ''' </summary>
    Public Overridable Sub SetUIStatsForWorkObject(WorkObject As SkyCadWorkObject) Implements ISkyCadUI.SetUIStatsForWorkObject
        For Each ReferenceObject As ISkyCadUI In SkyCadGlobalStuff.Session.OpenedUIs
            Dim ReferenceSkyCadMDIChildEditor As SkyCadEditorForm = TryCast(ReferenceObject, SkyCadEditorForm)

            If ReferenceSkyCadMDIChildEditor IsNot Nothing Then
                ReferenceSkyCadMDIChildEditor.SetUIStatsForWorkObject(WorkObject)
                Exit Sub
            End If

        Next

    End Sub


    Public Function GetOpenedEditor() As ISkyCadUI Implements ISkyCadUI.GetOpenedEditor
        For Each ReferenceObject As ISkyCadUI In SkyCadGlobalStuff.Session.OpenedUIs
            Dim ReferenceSkyCadMDIChildEditor As SkyCadEditorForm = TryCast(ReferenceObject, SkyCadEditorForm)

            If ReferenceSkyCadMDIChildEditor IsNot Nothing Then
                Return ReferenceSkyCadMDIChildEditor
            End If

        Next

        Return Nothing
    End Function

    Public Function GetOpenedLibrarySelector() As ISkyCadUI Implements ISkyCadUI.GetOpenedLibrarySelector
        For Each ReferenceObject As ISkyCadUI In SkyCadGlobalStuff.Session.OpenedUIs
            Dim ReferenceLibrarySelector As SkyCadLibrarySelector = TryCast(ReferenceObject, SkyCadLibrarySelector)

            If ReferenceLibrarySelector IsNot Nothing Then
                Return ReferenceLibrarySelector
            End If

        Next

        Return Nothing
    End Function

    Public Shared Function GetOpenedEditorForm() As SkyCadEditorForm
        For Each ReferenceObject As ISkyCadUI In SkyCadGlobalStuff.Session.OpenedUIs
            Dim ReferenceSkyCadMDIChildEditor As SkyCadEditorForm = TryCast(ReferenceObject, SkyCadEditorForm)

            If ReferenceSkyCadMDIChildEditor IsNot Nothing Then
                Return ReferenceSkyCadMDIChildEditor
            End If

        Next

        Return Nothing
    End Function


    ''' <summary>
    ''' One invalid item is enough to drop the whole selection and select the fallback, or the
    ''' main tree's root when there is no fallback.
    ''' </summary>
    Public Sub SelectAlternativeSelectedObjectIfRequired() Implements ISkyCadUI.SelectAlternativeSelectedObjectIfRequired
        Try
            For Each ReferenceItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
                If ReferenceItem.SourceSkyCadObject.IsValid = False Then
                    SelectedSkyCadUIItems.Clear()

                    If AlternativeSelectedItem IsNot Nothing Then
                        AlternativeSelectedItem.Selected = True
                    Else
                        MainView.TreeView.RootRow.Selected = True
                    End If

                    ' The loop stops here, since the list it walks has just been cleared.
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' Any failure, including an item without an object, also ends on the main tree's
            ' root, which needs MainView to be set.
            MainView.TreeView.RootRow.Selected = True
        End Try

    End Sub

    ''' <summary>
    ''' The first selected item holding this object decides, so a non-graphical one gives False
    ''' even if a graphical one follows.
    ''' </summary>
    Public Function IsObjectGraphicallySelected(SourceObject As SkyCadObject) As Boolean Implements ISkyCadUI.IsObjectGraphicallySelected
        For Each ReferenceItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            If ReferenceItem.SourceSkyCadObject Is SourceObject Then
                Dim ReferenceGraphicalItem As SkyCadGraphicalEditorItem = TryCast(ReferenceItem, SkyCadGraphicalEditorItem)
                If ReferenceGraphicalItem IsNot Nothing Then
                    Return True
                Else
                    Return False
                End If
            End If
        Next

        Return False
    End Function


    Public Sub ClearPressedKeys() Implements ISkyCadUI.ClearPressedKeys
        PressedKeys.Clear()
    End Sub


    ''' <summary>
    ''' An empty selection gives True, and any error gives False.
    ''' </summary>
    Public Function AreSelectedObjectsGraphicalElements() As Boolean Implements ISkyCadUI.AreSelectedObjectsGraphicalElements
        Try
            For Each ReferenceUIItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
                Dim ReferenceGraphicalElement As SkyCadGraphicalElement = TryCast(ReferenceUIItem.SourceSkyCadObject, SkyCadGraphicalElement)

                If ReferenceGraphicalElement Is Nothing Then Return False
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An empty selection gives True, and any error gives False.
    ''' </summary>
    Public Function AreSelectedObjectsConnectionPorts() As Boolean

        Try
            For Each ReferenceUIItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
                Dim ReferenceConnectionPort As SkyCadConnectionPort = TryCast(ReferenceUIItem.SourceSkyCadObject, SkyCadConnectionPort)

                If ReferenceConnectionPort Is Nothing Then Return False
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' An empty selection gives False here, unlike the two checks above.
    ''' </summary>
    Public Function AreSelectedObjectsGraphicalEditorItems() As Boolean

        Try

            If SelectedSkyCadUIItems.Count = 0 Then Return False

            For Each ReferenceUIItem As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
                Dim ReferenceGraphicalEditorItem As SkyCadGraphicalEditorItem = TryCast(ReferenceUIItem, SkyCadGraphicalEditorItem)

                If ReferenceGraphicalEditorItem Is Nothing Then Return False
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Typed characters reach a grid cell only when it is the single selected item.
    ''' </summary>
    Protected Sub SendPressedKey(KeyChar As Char)


        If SelectedSkyCadUIItems.Count <> 1 Then
            Exit Sub
        End If

        Dim ReferenceCell As SkyCadGridCell = TryCast(SelectedSkyCadUIItems.InnerList(0), SkyCadGridCell)

        If ReferenceCell IsNot Nothing Then
            ReferenceCell.GetPressedKey(KeyChar)
        End If
    End Sub

    ''' <summary>
    ''' The form repaints after the selector closes, whether or not the selection was cancelled.
    ''' </summary>
    Public Function AskForLibraryFolder() As SkyCadLibraryFolder Implements ISkyCadUI.AskForLibraryFolder
        Dim ReferenceSelector As New SkyCadLibrarySelector(SkyCadGlobalStuff.Session.CurrentLibrary)


        ReferenceSelector.ShowDialog()
        Refresh()
        If ReferenceSelector.SelectionCancelled = True Then
            ReferenceSelector.Close()

            Return Nothing
        Else
            Dim ReturnFolder As SkyCadLibraryFolder = ReferenceSelector.SelectedLibraryFolder

            ReferenceSelector.Close()
            Return ReturnFolder
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing on cancel, on an empty selection, or when the first selected item is not
    ''' a graphical object.
    ''' </summary>
    Public Function AskForThumbnail() As SkyCadGraphicalObject Implements ISkyCadUI.AskForThumbnail

        Dim ReferenceSelector As New SkyCadLibrarySelector(SkyCadGlobalStuff.Session.CurrentLibrary)

        ReferenceSelector.ShowDialog()
        Refresh()

        If ReferenceSelector.SelectionCancelled Then
            ReferenceSelector.Close()
            Return Nothing
        Else
            If ReferenceSelector.SelectedSkyCadUIItems.Count = 0 Then
                ReferenceSelector.Close()
                Return Nothing
            Else
                Dim ReturnGrahicalObject = TryCast(ReferenceSelector.SelectedSkyCadUIItems.InnerList(0).SourceSkyCadObject, SkyCadGraphicalObject)

                ReferenceSelector.Close()
                Return ReturnGrahicalObject
            End If
        End If

    End Function

    Public Overridable Sub UpdateAllWorkObjectPropertyDisplay(ModifiedClass As SkyCadClass) Implements ISkyCadUI.UpdateAllWorkObjectPropertyDisplay
    End Sub

    Public Overridable Sub UpdateLicenceIndication() Implements ISkyCadUI.UpdateLicenceIndication

    End Sub

    ''' <summary>
    ''' A missing or disposed tooltip window is recreated. Only one tooltip shows at a time, so
    ''' False is returned while one is already visible.
    ''' </summary>
    Public Function ShowToolTip(ToolTipID As SkyCadTooTipsManager.ToolTipsIDs) As Boolean Implements ISkyCadUI.ShowToolTip
        If SkyCadGlobalStuff.Session.ToolTipForm Is Nothing OrElse SkyCadGlobalStuff.Session.ToolTipForm.FormDisposed Then
            SkyCadGlobalStuff.Session.ToolTipForm = New SkyCadToolTipViewer()
        End If


        If SkyCadGlobalStuff.Session.ToolTipForm.FormVisible Then
            Return False
        End If

        SkyCadGlobalStuff.Session.ToolTipForm.SetToolTip(ToolTipID)
        SkyCadGlobalStuff.Session.ToolTipForm.ShowForm()

        Return True
    End Function


    Public Overridable Sub ApplyQuickSetupResults(QuickSetupResultsToProcess As SkyCadQuickSetupResults, Optional ShowFinalMessage As Boolean = True) Implements ISkyCadUI.ApplyQuickSetupResults

    End Sub


    Public Overridable Sub ReloadCurrentLibrary() Implements ISkyCadUI.ReloadCurrentLibrary

    End Sub


    Public Overridable Function GetDisplayedView() As ISkyCadView Implements ISkyCadUI.GetDisplayedView
        Return ActiveView
    End Function
    Public Overridable Sub ShowOptionsView() Implements ISkyCadUI.ShowOptionsView

    End Sub

    Public Overridable Sub HideOptionsView() Implements ISkyCadUI.HideOptionsView

    End Sub
    Public Overridable Sub ShowOptionsViewIfNeeded() Implements ISkyCadUI.ShowOptionsViewIfNeeded

    End Sub
    Public Overridable Sub FreezeGalveLixDisplay() Implements ISkyCadUI.FreezeGalveLixDisplay
        If FormRibbon IsNot Nothing Then
            FormRibbon.FreezeControlDrawing()
        End If
    End Sub
    Public Overridable Sub ThawGalveLixDisplay() Implements ISkyCadUI.ThawGalveLixDisplay
        If FormRibbon IsNot Nothing Then
            FormRibbon.ThawControlDrawing()
        End If
    End Sub

    Public Sub ResetRibbonSettings() Implements ISkyCadUI.ResetRibbonSettings
        FormRibbon.ResetCashedValues()
        FormRibbon.InitialiseRibbon()
        SetRibbon()
    End Sub

    ''' <summary>
    ''' Rebuilds the dark set from the standard set under the same keys. Bitmaps are converted,
    ''' and other images are reused as they are.
    ''' </summary>
    Private Shared Sub InitialiseDarkModeIcons()
        _DarkModeUIIcons = New Dictionary(Of String, Image)
        For Each Icon As KeyValuePair(Of String, Image) In _StandardUIIcons
            Dim ReferenceImage As Image = Icon.Value
            Dim ReferenceBitmap As Bitmap = TryCast(ReferenceImage, Bitmap)
            Dim FinalImage As Image = Nothing

            If ReferenceBitmap IsNot Nothing Then

                FinalImage = SkyCadCommonControlTools.GetDarkModeIcon(ReferenceBitmap)
            Else
                FinalImage = ReferenceImage
            End If

            _DarkModeUIIcons.Add(Icon.Key, FinalImage)
        Next
    End Sub
#Region "KeyboardShortcut"
    ''' <summary>
    ''' Reads the session's KeyboardShortcuts text. Each line holds a function call name
    ''' followed by integer Keys codes, all split by "/". For example, "Undo/17/90" is
    ''' ControlKey (17) plus Z (90). Returns an empty set when no line matches.
    ''' </summary>
    Public Function GetKeyBoardShortCutForFunctionCall(FunctionCall As String) As HashSet(Of Keys)
        Dim ReturnHashSet As New HashSet(Of Keys)

        Dim CurrentKeyBoardShortcuts As String = SkyCadGlobalStuff.Session.KeyboardShortcuts
        Dim Shortcuts As String() = CurrentKeyBoardShortcuts.Split(New String() {vbNewLine}, StringSplitOptions.None)

        For Each Entry As String In Shortcuts
            Dim Cutentries As String() = Entry.Split("/"c)

            ' Names match with surrounding spaces and letter case ignored, and only the first
            ' matching line is read.
            If Cutentries(0).Trim.ToUpper = FunctionCall.Trim.ToUpper Then
                For CutEntryNumber = 1 To Cutentries.GetUpperBound(0)
                    ' Parts that do not convert are skipped one at a time, so a partly
                    ' unreadable line still yields the keys it can.
                    Try
                        ReturnHashSet.Add(CType(CInt(Cutentries(CutEntryNumber)), Keys))
                    Catch ex As Exception

                    End Try
                Next
                Exit For
            End If
        Next

        Return ReturnHashSet
    End Function

    Public Overridable Function GetFunctionCallForKeyBoardShortCut(ShortcutKeys As HashSet(Of Integer)) As String
        Dim ReturnValue As String = ""
        Dim CurrentKeyBoardShortcuts As String = SkyCadGlobalStuff.Session.KeyboardShortcuts

        Try

            Dim Shortcuts As String() = CurrentKeyBoardShortcuts.Split(New String() {vbNewLine}, StringSplitOptions.None)

            ' Lines are tried from the top and the first match wins. The defaults give Delete
            ' and Close the same code (Delete = 46), and CancelSelection and SelectionMode
            ' both Escape, so the earlier line is the one returned.
            For Each Entry As String In Shortcuts
                Dim Cutentries As String() = Entry.Split("/"c)

                ' A stored line matches only when it holds exactly as many key codes as are
                ' held, and each stored code is found in the held set. Counting goes per
                ' stored code, so a line that repeats a code can match a set missing a key:
                ' "X/17/17" matches {17, 90}.
                If Cutentries.GetUpperBound(0) = ShortcutKeys.Count Then
                    Dim CountResemblance As New Integer
                    CountResemblance = 0

                    For CutEntryNumber = 1 To Cutentries.GetUpperBound(0)
                        For Each Key In ShortcutKeys
                            ' CInt throws on a part that is not a number, and the catch below
                            ' then ends the whole lookup with an empty result instead of
                            ' moving to the next line.
                            If Key = CInt(Cutentries(CutEntryNumber)) Then
                                CountResemblance += 1
                                Exit For
                            End If
                        Next
                    Next

                    If CountResemblance = ShortcutKeys.Count Then
                        ' The name comes back as stored, without the trimming and case folding
                        ' that GetKeyBoardShortCutForFunctionCall applies when it compares
                        ' names.
                        Return Cutentries(0)
                    End If
                End If
            Next

        Catch ex As Exception
            Return ""
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Rewrites the whole shortcut text. Every line whose name matches, trimmed and in any
    ''' case, is replaced; other lines stay in place; a new line is appended when none matched.
    ''' An empty key set leaves the name alone on its line, so that shortcut has no keys while
    ''' the entry remains.
    ''' </summary>
    Public Sub SetKeyBoardShortCutForFunctionCall(FunctionCall As String, KeyboardShortcuts As HashSet(Of Keys)) Implements ISkyCadUI.SetKeyBoardShortCutForFunctionCall
        Dim ReturnHashSet As New HashSet(Of Keys)

        Dim CurrentKeyBoardShortcuts As String = SkyCadGlobalStuff.Session.KeyboardShortcuts
        Dim Existing As Boolean = False
        Dim ShortCuts As New List(Of String)
        Dim Shortcut As String

        For Each Entry As String In CurrentKeyBoardShortcuts.Split(New String() {vbNewLine}, StringSplitOptions.None)
            Dim Cutentries As String() = Entry.Split("/"c)
            If Cutentries(0).Trim.ToUpper = FunctionCall.Trim.ToUpper Then
                Entry = GetKeyboardShortcutFormatedSettingValue(FunctionCall, KeyboardShortcuts)
                ShortCuts.Add(Entry)
                Existing = True
            Else
                ShortCuts.Add(Entry)
            End If
        Next

        If Existing = False Then
            Dim NewKeyboardShortcutStructure As String = GetKeyboardShortcutFormatedSettingValue(FunctionCall, KeyboardShortcuts)
            ShortCuts.Add(NewKeyboardShortcutStructure)
        End If

        Dim FinalsettingValue As String = ""
        For Each Shortcut In ShortCuts
            ' No separator is added while the text built so far is blank, so leading empty
            ' lines drop out. Empty lines after real content are kept.
            If FinalsettingValue.Trim <> "" Then FinalsettingValue &= vbNewLine
            FinalsettingValue &= Shortcut
        Next

        SkyCadGlobalStuff.Session.KeyboardShortcuts = FinalsettingValue
    End Sub


    Private Function GetKeyboardShortcutFormatedSettingValue(FunctionCall As String, KeyboardShortcut As HashSet(Of Keys)) As String
        ' With no function call name the result is an empty line, and
        ' SetKeyBoardShortCutForFunctionCall still stores it.
        If FunctionCall Is Nothing OrElse FunctionCall.Trim = "" Then Return ""
        Dim NewSettingStructure As String = FunctionCall

        ' Codes are written in the set's enumeration order. Matching compares sets, so this
        ' order does not affect lookups.
        For Each Item As Keys In KeyboardShortcut
            Try
                NewSettingStructure &= "/"
                NewSettingStructure &= CInt(Item).ToString
            Catch ex As Exception
                'Potential casting item (We do nothing)
            End Try
        Next

        Return NewSettingStructure
    End Function

    ''' <summary>
    ''' Registers the session setting that holds the shortcut text and fills it with the default
    ''' table. Several defaults share keys: Delete and Close, CancelSelection and SelectionMode,
    ''' and both AssignFromCatalogue entries. GetFunctionCallForKeyBoardShortCut settles each
    ''' clash by line order.
    ''' </summary>
    Private Function InitialiseKeyboardShortcutSetting() As SkyCadSetting Implements ISkyCadUI.InitialiseKeyboardShortcutSetting
        Dim ReferenceSetting As SkyCadSetting = SkyCadGlobalStuff.Session.AddSetting("KeyBoardShortcutsSetting", SkyCadSetting.Types.String, "", False, True, False, False)

        Dim DefaultString As String = ""

        ' Ctrl shortcuts store ControlKey (17), the code KeyDown records when Ctrl goes down,
        ' not the Control modifier flag.
        DefaultString = "Undo/" & CInt(Keys.ControlKey).ToString & "/" & CInt(Keys.Z).ToString & vbNewLine
        DefaultString &= "Redo/" & CInt(Keys.ControlKey).ToString & "/" & CInt(Keys.Y).ToString & vbNewLine
        DefaultString &= "Delete/" & CInt(Keys.Delete).ToString & vbNewLine
        DefaultString &= "Cut/" & CInt(Keys.ControlKey).ToString & "/" & CInt(Keys.X).ToString & vbNewLine
        DefaultString &= "Copy/" & CInt(Keys.ControlKey).ToString & "/" & CInt(Keys.C).ToString & vbNewLine
        DefaultString &= "Paste/" & CInt(Keys.ControlKey).ToString & "/" & CInt(Keys.V).ToString & vbNewLine
        DefaultString &= "Explore/" & CInt(Keys.F10).ToString & vbNewLine
        DefaultString &= "ValidateSelection/" & CInt(Keys.Enter).ToString & vbNewLine
        DefaultString &= "CancelSelection/" & CInt(Keys.Escape).ToString & vbNewLine
        DefaultString &= "DisplayPreviousTab/" & CInt(Keys.ShiftKey).ToString & "/" & CInt(Keys.P).ToString & vbNewLine
        DefaultString &= "DisplayNextTab/" & CInt(Keys.ShiftKey).ToString & "/" & CInt(Keys.N).ToString & vbNewLine
        DefaultString &= "SelectionMode/" & CInt(Keys.Escape).ToString & vbNewLine
        DefaultString &= "LinkWith/" & CInt(Keys.F4).ToString & vbNewLine
        DefaultString &= "SaveAll/" & CInt(Keys.ControlKey).ToString & "/" & CInt(Keys.S).ToString & vbNewLine
        DefaultString &= "LinkOPRs/" & CInt(Keys.F3).ToString & vbNewLine
        DefaultString &= "MoveConnectionTextOnAxis/" & CInt(Keys.F7).ToString & vbNewLine
        DefaultString &= "ExploreBlock/" & CInt(Keys.F11).ToString & vbNewLine
        DefaultString &= "Close/" & CInt(Keys.Delete).ToString & vbNewLine
        DefaultString &= "Navigate/" & CInt(Keys.F2).ToString & vbNewLine
        DefaultString &= "AssignFromCatalogue/" & CInt(Keys.F5).ToString & vbNewLine
        DefaultString &= "AssignToLocation/" & CInt(Keys.F6).ToString & vbNewLine
        DefaultString &= "ShowOrHideConnectionNumber/" & CInt(Keys.F8).ToString & vbNewLine
        DefaultString &= "ShowOrHideCablingInfo/" & CInt(Keys.F9).ToString & vbNewLine
        ' Every line, the last one too, ends with a new line, so the readers' split yields a
        ' trailing empty entry. It carries no keys and can only give back an empty name.
        DefaultString &= "AssignFromCatalogueForLayout/" & CInt(Keys.F5).ToString & vbNewLine

        ReferenceSetting.Value(True) = DefaultString

        Return ReferenceSetting
    End Function

    Public Overridable Sub ExecuteShortcutKeys(PressedKeys As HashSet(Of Integer))
        If FormRibbon Is Nothing Then Exit Sub
        FormRibbon.ExecuteShortCutKeys(PressedKeys)
    End Sub

    ''' <summary>
    ''' Builds a readable label from the stored keys; for example, codes 17 and 86 give "(CTRL +
    ''' V)". Keys appear in the set's order. An empty result means either no shortcut or no
    ''' catalogue ID.
    ''' </summary>
    Public Function GetShortCutLabelForGraphicalObject(GraphicalObject As SkyCadGraphicalObject, Optional WithoutParenthesis As Boolean = False) As String
        If GraphicalObject Is Nothing Then Return ""
        Dim CatalogueID As String = ""
        If GraphicalObject.CatalogueIDProperty IsNot Nothing Then CatalogueID = GraphicalObject.CatalogueIDProperty.GetValue(GraphicalObject).Trim
        If CatalogueID = "" Then Return ""

        Dim FunctionCall As String = "SelectLibraryThumbnail:" & CatalogueID

        Dim ShortCuts = GetKeyBoardShortCutForFunctionCall(FunctionCall)

        If ShortCuts Is Nothing OrElse ShortCuts.Count = 0 Then Return ""

        Dim ReturnLabel As String = ""

        For Each ReferenceKey As Integer In ShortCuts
            If ReturnLabel <> "" Then
                ReturnLabel &= " + "

            End If

            ReturnLabel &= GetGenericKeyLabel([Enum].GetName(GetType(Keys), ReferenceKey))
        Next

        Dim FinalString As String = ReturnLabel
        If WithoutParenthesis = False Then
            FinalString = "(" & ReturnLabel & ")"
        End If

        Return FinalString
    End Function
    Private Function GetGenericKeyLabel(CurrentName As String) As String
        Select Case CurrentName
            Case NameOf(Keys.ControlKey)
                Return "CTRL"
            Case NameOf(Keys.Delete)
                Return "DEL"
            Case Else
                Return CurrentName
        End Select
    End Function
#End Region

    ''' <summary>
    ''' Collects unassigned I/Os, whether selected directly or through the workblock that
    ''' represents them; other items are skipped.
    ''' </summary>
    Public Function GetSelectedUnassignedIOs() As SkyCadDictionary

        Dim ReturnDictionary As New SkyCadDictionary


        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceIO As SkyCadPLCIO = TryCast(Item.SourceSkyCadObject, SkyCadPLCIO)
            Dim ReferenceBlock As SkyCadWorkBlock = TryCast(Item.SourceSkyCadObject, SkyCadWorkBlock)

            Select Case True
                Case ReferenceIO IsNot Nothing
                    If ReferenceIO.IsUnassignedIO Then ReturnDictionary.Add(ReferenceIO)
                Case ReferenceBlock IsNot Nothing
                    ReferenceIO = TryCast(ReferenceBlock.RepresentedWorkObject, SkyCadPLCIO)

                    If ReferenceIO IsNot Nothing Then
                        If ReferenceIO.IsUnassignedIO Then ReturnDictionary.Add(ReferenceIO)
                    End If
            End Select
        Next

        Return ReturnDictionary
    End Function
    ''' <summary>
    ''' Every item must be an assigned I/O with a non-blank description, and an empty selection
    ''' gives True.
    ''' </summary>
    Protected Function AreAssignedIOsSelected() As Boolean
        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceIO As SkyCadPLCIO = TryCast(Item.SourceSkyCadObject, SkyCadPLCIO)
            Select Case True
                Case ReferenceIO Is Nothing
                    Return False
                Case ReferenceIO.IsAssigned = False
                    Return False
                Case ReferenceIO.Description.Trim = ""
                    Return False
            End Select
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns True at the first assigned I/O with a blank description and False at the first
    ''' item that is not an I/O, so list order decides.
    ''' </summary>
    Protected Function AreUnusedDeviceIOsSelected() As Boolean
        For Each Item As ISkyCadUIItem In SelectedSkyCadUIItems.InnerList
            Dim ReferenceIO As SkyCadPLCIO = TryCast(Item.SourceSkyCadObject, SkyCadPLCIO)
            Select Case True
                Case ReferenceIO Is Nothing
                    Return False
                Case ReferenceIO.IsAssigned AndAlso ReferenceIO.Description.Trim = ""
                    Return True
            End Select
        Next

        Return False
    End Function

    ''' <summary>
    ''' Measures with this form's graphics, which are disposed once the size is taken.
    ''' </summary>
    Public Shadows Function MeasureText(InputText As String, ReferenceFont As Font) As Size Implements ISkyCadUI.MeasureText

        Using CG As Graphics = Me.CreateGraphics
            Return CG.MeasureString(InputText, ReferenceFont).ToSize
        End Using

    End Function


    Private Sub SkyCadForm_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' Keys pressed while a threaded process runs are not recorded. KeyUp has no such check
        ' and still removes codes.
        If SkyCadThreadingProcess.ThreadingInProcess = True Then Exit Sub

        ' The Windows key's own KeyDown sets the flag, and the branch below clears it at once.
        ' That key therefore never enters PressedKeys or reaches the ribbon.
        If e.KeyCode = Keys.LWin OrElse e.KeyCode = Keys.RWin Then
            WindowsButtonPressed = True
        End If

        If WindowsButtonPressed Then
            WindowsButtonPressed = False
        Else

            ' Escape replaces whatever was held, so it always runs as a single-key shortcut.
            If e.KeyCode = Keys.Escape Then
                PressedKeys.Clear()
                PressedKeys.Add(e.KeyCode)
            Else
                ' KeyValue is the integer form of KeyCode, so the Contains test and the Add
                ' refer to the same code.
                If Not PressedKeys.Contains(e.KeyCode) Then PressedKeys.Add(e.KeyValue)
            End If
            If My.Computer.Keyboard.CtrlKeyDown = True Then Me.Cursor = Cursors.Default
            ' Runs on every KeyDown, auto-repeat included, with the full set of keys still
            ' held. A chord fires once its last key goes down.
            ExecuteShortcutKeys(PressedKeys)
        End If
    End Sub

    Private Sub SkyCadForm_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MyBase.KeyPress

        SendPressedKey(e.KeyChar)
    End Sub

    Private Sub SkyCadForm_KeyUp(sender As Object, e As KeyEventArgs) Handles MyBase.KeyUp


        If e.KeyCode = Keys.LWin OrElse e.KeyCode = Keys.RWin Then
            WindowsButtonPressed = False
        End If

        If WindowsButtonPressed Then Exit Sub

        ' Only the released key is dropped, so the rest of a chord stays held for the next
        ' KeyDown.
        If PressedKeys.Contains(e.KeyCode) Then PressedKeys.Remove(e.KeyValue)
        If ActiveView IsNot Nothing Then
            ' The active view sees every release, whether or not a shortcut ran on the way
            ' down.
            ActiveView.ReactToKeyPress(e.KeyCode)
        End If
    End Sub
    Private Sub SkyCadForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        SetRibbon()
    End Sub

    ''' <summary>
    ''' Wheel input goes to ControlUnderMouse rather than to the focused control.
    ''' </summary>
    Private Sub SkyCadForm_MouseWheel(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel
        If ControlUnderMouse IsNot Nothing Then
            ControlUnderMouse.ReactToMouseScroll(e)
        End If

    End Sub
    Private Sub SkyCadForm_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' Keeps a visible overlay covering the form below the ribbon after a resize, with the
        ' same placement Refresh uses.
        If DarkScreen IsNot Nothing AndAlso DarkScreen.Visible = True Then
            DarkScreen.Top = FormRibbon.Bottom
            DarkScreen.Left = 0
            DarkScreen.Width = Me.Width
            DarkScreen.Height = Me.Height
            DarkScreen.BringToFront()
        End If

        If FormRibbon IsNot Nothing Then
            FormRibbon.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Shared by every form, so the Windows key state is a single flag for the whole process.
    ''' </summary>
    Private Shared _WindowsButtonPressed As Boolean = False
    Private Shared Property WindowsButtonPressed As Boolean
        Get
            Return _WindowsButtonPressed
        End Get
        Set(value As Boolean)
            _WindowsButtonPressed = value
        End Set
    End Property

    ''' <summary>
    ''' Shared by every form. While True, a held Shift or Ctrl does not turn a selection into
    ''' add-to-selection. Starting or closing a user function call sets it back to False.
    ''' </summary>
    Public Shared Property ViewBeingActivated As Boolean = False
    Private _DarkScreen As Label
    Protected ReadOnly Property DarkScreen As Label
        Get
            Return _DarkScreen
        End Get
    End Property
End Class
