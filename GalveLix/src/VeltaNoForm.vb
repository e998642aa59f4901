' Base window class that wraps every screen in a shared shell and lets those screens share one
' selection model. The constructor builds the shell: a grey background, thin docked padding
' strips, a main container holding the ribbon, and a hidden overlay used while keyboard shortcuts
' are being defined. User commands arrive in ExecuteFunctionCall as ribbon function-call strings,
' usually bracketed by InitialiseUserFunctionCall and CloseUserFunctionCall, and act on
' SelectedVeltaNoUIItems. GetRibbonTemplate rebuilds the ribbon from that selection each time
' SetRibbon runs, so tabs appear only when the selection qualifies. AddToSelectedItems and
' RemoveFromSelectedItems keep the selection, the active view and the ribbon in step. Keyboard
' shortcuts live in one session string of newline-separated "FunctionCall/keycode/keycode" lines,
' which the shortcut helpers parse, match and rewrite.
Imports ElviNo
Imports ElviNo.VeltaNoGlobalStuff
Imports ElviNo.VeltaNoInterfaces
Imports RalraRia
Imports InputDialogLibrary

Partial Public MustInherit Class VeltaNoForm
    Implements IVeltaNoMenuCaller
    Implements IVeltaNoUI

    ''' <summary>
    ''' The CurrentSession argument is not read here; every session access goes through
    ''' VeltaNoGlobalStuff.Session. _Initialising stays True from just after InitializeComponent
    ''' until the last statement, so anything that checks Initialising during control setup sees the
    ''' form as still being built. An exception before the end leaves the flag True.
    ''' </summary>
    Public Sub New(CurrentSession As VeltaNoSession)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _Initialising = True
        ' The overlay is created hidden and is only shown by Refresh, while the ribbon item whose
        ' function call is "DefineKeyBoardShortCut" has Selected status. SizeChanged keeps it
        ' covering the form below the ribbon.
        _DarkScreen = New Label()
        ' The overlay uses the same ARGB grey as the form background and padding strips, so it
        ' blends with the shell and only its text stands out.
        DarkScreen.BackColor = Color.FromArgb(255, 78, 78, 78)
        DarkScreen.AutoSize = False
        DarkScreen.Font = New Font("Arial", 25)
        DarkScreen.ForeColor = Color.FromArgb(255, 180, 180, 180)
        DarkScreen.TextAlign = ContentAlignment.MiddleCenter
        DarkScreen.Text = "Select the button for which you want a keyboard shortcut." & vbNewLine & vbNewLine & "Alternatively, to learn about an existing keyboard shortcut, press it now."
        ' The overlay is added before the padding strips and main container are brought to front,
        ' so Refresh and SizeChanged must call BringToFront on it each time it is shown.
        Me.Controls.Add(DarkScreen)
        DarkScreen.Visible = False


        ' Registers this form in the session-wide list that GetOpenedEditor,
        ' GetOpenedLibrarySelector, GetOpenedEditorForm and the UI-stats methods search.
        VeltaNoGlobalStuff.Session.OpenedUIs.Add(Me)

        ' Dpi scaling makes the pixel widths below (2, 1 and 1) and the minimum size follow the
        ' screen's DPI.
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.Dpi
        ' Icons must be loaded before any ribbon item asks for an image. The dictionaries are
        ' shared, so only the first form that finds them empty does the work.
        LoadUIIcons()
        Me.MinimumSize = New Size(500, 300)
        Me.BackColor = Color.FromArgb(255, 78, 78, 78)
        ' WinForms lays out docked controls from the back of the z-order to the front. Each
        ' BringToFront here puts the control after the previous one, so the left, right and bottom
        ' strips claim their edges first.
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
        ' MainContainer is brought to front last, so its Fill dock is laid out after the strips.
        ' It takes whatever area the 2-pixel left, 1-pixel right and 1-pixel bottom strips leave.
        Me.Controls.Add(MainContainer)
        ' The container copies the form's colour at this point. A later change to Me.BackColor is
        ' not passed on.
        MainContainer.BackColor = Me.BackColor
        MainContainer.Dock = System.Windows.Forms.DockStyle.Fill
        MainContainer.BringToFront()
        ' Reading FormRibbon here creates the ribbon lazily, so the ribbon exists and is parented
        ' before Load calls SetRibbon.
        MainContainer.Controls.Add(FormRibbon)
        ' KeyPreview makes the form's KeyDown, KeyPress and KeyUp handlers run before the focused
        ' child control. This is what lets PressedKeys track held keys and fire shortcuts anywhere
        ' in the window.
        Me.KeyPreview = True
        Me.Icon = My.Resources.VeltaNoLogoIconFilled

        ' Passing Me as the caller sends this item's "HighlightPerOption" function call back to
        ' ExecuteFunctionCall. OptionsHighlighted and SetHighlightPerOption read its Status to
        ' decide whether highlighting is on.
        OptionHighlightRibbonItem = New VeltaNoRibbonItem(Nothing, VeltaNoRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "HighlightOptions", VeltaNoRibbonItem.Sizes.Large, "Highlight selected options", Me, "HighlightPerOption", True, Nothing, True)

        ' The "ZoomWindow" function call also routes to this form. ExecuteFunctionCall closes any
        ' open call of that name before it starts the zoom.
        GraphicalDisplayZoomWindowRibbonItem = New VeltaNoRibbonItem(Nothing, VeltaNoRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "ZoomWindow", VeltaNoRibbonItem.Sizes.Small, "Zoom window", Me, "ZoomWindow", False, Nothing, True)

        ' Cleared only after both ribbon items exist, so Initialising is False only once
        ' construction has fully succeeded.
        _Initialising = False
    End Sub

#Region "Control drawing variables"
    ''' <summary>
    ''' Declared WithEvents so title-bar events can be handled in this class. The Text property
    ''' mirrors the form text into its FormText label.
    ''' </summary>
    Private WithEvents _TitleBar As New VeltaNoFormTitleBar
    Public ReadOnly Property TitleBar As VeltaNoFormTitleBar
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
    ''' <summary>
    ''' The padding strips are created with the form, docked by the constructor and painted in the
    ''' shell grey. TopPadding is created here but the constructor never adds it to Controls.
    ''' </summary>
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
    ''' <summary>
    ''' MainContainer fills whatever space the padding strips leave and hosts the ribbon, so derived
    ''' forms add their content into it.
    ''' </summary>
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
            ' The base Text is always set first. The title-bar copy is written only while the bar
            ' exists, so the two match whenever a title bar is present.
            MyBase.Text = Value
            If TitleBar IsNot Nothing Then
                TitleBar.FormText.Text = Value
            End If
        End Set
    End Property

    Private _FormRibbon As VeltaNoRibbon
    Public ReadOnly Property FormRibbon As VeltaNoRibbon
        Get
            ' Created on first read and kept afterwards, so the constructor, GetRibbonTemplate and
            ' Refresh all share one ribbon instance.
            If _FormRibbon Is Nothing Then
                _FormRibbon = New VeltaNoRibbon
            End If
            Return _FormRibbon
        End Get
    End Property

#Region "Interface functions"
#Region "Properties"
    ''' <summary>
    ''' Shadows the Control.Handle member so the interface can expose it. The value still comes from
    ''' the base form's window handle.
    ''' </summary>
    Public Shadows ReadOnly Property Handle As IntPtr Implements IVeltaNoUI.Handle
        Get
            Return MyBase.Handle
        End Get
    End Property
    ''' <summary>
    ''' The selection list shared by every command in this class. Items are UI wrappers such as grid
    ''' rows, grid cells or graphical editor items, and each command reads SourceVeltaNoObject to
    ''' reach the model object.
    ''' </summary>
    Private _SelectedVeltaNoIUItems As New VeltaNoSelectedUIItemList
    Public ReadOnly Property SelectedVeltaNoUIItems As VeltaNoSelectedUIItemList Implements IVeltaNoUI.SelectedVeltaNoUIItems
        Get
            Return _SelectedVeltaNoIUItems
        End Get
    End Property
    Private _ActiveView As IVeltaNoView
    Public ReadOnly Property ActiveView As IVeltaNoView Implements IVeltaNoUI.ActiveView
        Get


            ' Gives Nothing when no view has ever been set through SetActiveView.
            If _ActiveView Is Nothing Then
                Return Nothing
            Else
                ' A view with no parent UI is replaced by MainView, so callers get the main view
                ' rather than the detached one; MainView may itself be Nothing.
                If _ActiveView.ParentVeltaNoUI Is Nothing Then
                    Return MainView
                Else
                    Return _ActiveView
                End If
            End If

        End Get
    End Property
    Public ReadOnly Property HasFocus As Boolean Implements IVeltaNoUI.HasFocus
        Get
            Return ContainsFocus
        End Get
    End Property
    ''' <summary>
    ''' Fallback item that RemoveFromSelectedItems, EnsureAnObjectIsSelected and
    ''' SelectAlternativeSelectedObjectIfRequired select when the selection is empty or stale.
    ''' </summary>
    Private _AlternativeSelectedItem As IVeltaNoUIItem
    Protected Property AlternativeSelectedItem As IVeltaNoUIItem
        Get
            ' With nothing stored, the getter offers MainView's root row, but only while the root
            ' row's object is valid. This branch dereferences MainView.TreeView without a check,
            ' so MainView must be set before the fallback is read.
            If _AlternativeSelectedItem Is Nothing Then
                If MainView.TreeView.RootRow.SourceVeltaNoObject.IsValid Then
                    Return MainView.TreeView.RootRow
                Else
                    Return Nothing
                End If
            Else
                ' An item with no source object falls back to the root row without checking that
                ' row's validity, unlike the two neighbouring branches.
                If _AlternativeSelectedItem.SourceVeltaNoObject Is Nothing Then
                    Return MainView.TreeView.RootRow
                ElseIf _AlternativeSelectedItem.SourceVeltaNoObject.IsValid = False Then

                    ' A stored item whose object became invalid gives the same answer as the empty
                    ' case: the root row when valid, otherwise Nothing.
                    If MainView.TreeView.RootRow.SourceVeltaNoObject.IsValid Then
                        Return MainView.TreeView.RootRow
                    Else
                        Return Nothing
                    End If
                Else

                    Return _AlternativeSelectedItem
                End If
            End If

        End Get
        Set(value As IVeltaNoUIItem)
            _AlternativeSelectedItem = value
        End Set
    End Property
    ''' <summary>
    ''' The grid state is not stored separately; it is read from the ribbon item's Status. With no
    ''' ribbon item assigned, ShowGrid is always False.
    ''' </summary>
    Public Property ShowGrid As Boolean Implements IVeltaNoUI.ShowGrid
        Get
            If GraphicalDisplayShowOrHideGridRibbonItem Is Nothing Then
                Return False
            Else
                Select Case GraphicalDisplayShowOrHideGridRibbonItem.Status
                    Case VeltaNoRibbonItem.Statuses.Selected
                        Return True
                    Case Else
                        Return False
                End Select
            End If
        End Get
        Set(value As Boolean)
            ' Assigning the current value, or assigning before the ribbon item exists, returns
            ' early, so the Refresh below runs only on a real change.
            If GraphicalDisplayShowOrHideGridRibbonItem Is Nothing Then Exit Property
            If value = ShowGrid Then Exit Property
            Select Case value
                Case True

                    GraphicalDisplayShowOrHideGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Selected
                    ' The label names the opposite action: a selected item reads "Hide grid" and
                    ' an unselected one reads "Show grid".
                    GraphicalDisplayShowOrHideGridRibbonItem.ItemText = "Hide grid"
                Case False
                    GraphicalDisplayShowOrHideGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Unselected
                    GraphicalDisplayShowOrHideGridRibbonItem.ItemText = "Show grid"
            End Select
            Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Assigned from outside this class. SetShowGridRibbonItemStatus dereferences it without a
    ''' check, so it must be set before that method is called.
    ''' </summary>
    Public Property GraphicalDisplayShowOrHideGridRibbonItem As VeltaNoRibbonItem Implements IVeltaNoUI.GraphicalDisplayShowOrHideGridRibbonItem
    ''' <summary>
    ''' Same pattern as ShowGrid: the value comes from the sub-grid item's Status, and the setter is
    ''' a no-op without the item or when unchanged.
    ''' </summary>
    Public Property ShowSubGrid As Boolean Implements IVeltaNoUI.ShowSubGrid
        Get
            If GraphicalDisplayShowOrHideSubGridRibbonItem Is Nothing Then
                Return False
            Else
                Select Case GraphicalDisplayShowOrHideSubGridRibbonItem.Status
                    Case VeltaNoRibbonItem.Statuses.Selected
                        Return True
                    Case Else
                        Return False
                End Select
            End If
        End Get
        Set(value As Boolean)
            If GraphicalDisplayShowOrHideSubGridRibbonItem Is Nothing Then Exit Property
            ' The early exit avoids a full form Refresh when the state does not change.
            If value = ShowSubGrid Then Exit Property
            Select Case value
                Case True

                    GraphicalDisplayShowOrHideSubGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Selected
                    GraphicalDisplayShowOrHideSubGridRibbonItem.ItemText = "Hide Sub-grid"
                Case False
                    GraphicalDisplayShowOrHideSubGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Unselected
                    GraphicalDisplayShowOrHideSubGridRibbonItem.ItemText = "Show Sub-grid"
            End Select
            Refresh()
        End Set
    End Property
    Private _GraphicalDisplayShowOrHideSubGridRibbonItem As VeltaNoRibbonItem
    Public Property GraphicalDisplayShowOrHideSubGridRibbonItem As VeltaNoRibbonItem
        Get
            Return _GraphicalDisplayShowOrHideSubGridRibbonItem
        End Get
        Set(value As VeltaNoRibbonItem)
            _GraphicalDisplayShowOrHideSubGridRibbonItem = value
        End Set
    End Property
    Private _SelectionAreaInProcess As Boolean = False

    ''' <summary>
    ''' Drives the session-wide SuspendRefresh flag. Ending a selection area sets SuspendRefresh to
    ''' False even if other code had suspended refresh for its own reasons.
    ''' </summary>
    Public Property SelectionAreaInProcess As Boolean Implements IVeltaNoUI.SelectionAreaInProcess
        Get
            Return _SelectionAreaInProcess
        End Get
        Set(Value As Boolean)
            _SelectionAreaInProcess = Value
            If SelectionAreaInProcess Then
                VeltaNoGlobalStuff.Session.SuspendRefresh = True
            Else
                VeltaNoGlobalStuff.Session.SuspendRefresh = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' Integer key codes currently held, added in KeyDown and removed in KeyUp. The set is emptied
    ''' by Escape, SetToIdle and ClearPressedKeys, and is matched against stored shortcuts on every
    ''' KeyDown.
    ''' </summary>
    Private ReadOnly _PressedKeys As New HashSet(Of Integer)

    Private ReadOnly Property PressedKeys As HashSet(Of Integer)
        Get
            Return _PressedKeys
        End Get
    End Property
    Private _MainView As VeltaNoView


    Public Property MainView As VeltaNoView
        Get
            Return _MainView
        End Get
        Set(value As VeltaNoView)
            _MainView = value
        End Set
    End Property

    Public Overridable ReadOnly Property Modal As Boolean Implements IVeltaNoUI.Modal
        Get
            Return MyBase.Modal
        End Get
    End Property
    ''' <summary>
    ''' Chosen on every read from the session's DarkMode flag, so switching the mode changes which
    ''' icon set callers get without reloading resources.
    ''' </summary>
    Public Shared ReadOnly Property UIIcons As Dictionary(Of String, Image)
        Get
            If VeltaNoGlobalStuff.Session.DarkMode = True Then
                Return _DarkModeUIIcons
            Else
                Return _StandardUIIcons
            End If
        End Get
    End Property

    ''' <summary>
    ''' Always gives the light set, whatever the current mode.
    ''' </summary>
    Public Shared ReadOnly Property StandardModeUIIcons As Dictionary(Of String, Image)
        Get
            Return _StandardUIIcons
        End Get
    End Property

    Public ReadOnly Property VeltaNoResourcesIcons() As Dictionary(Of String, Image) Implements IVeltaNoUI.VeltaNoResourcesIcons
        Get
            Return UIIcons
        End Get
    End Property

    Private _ShowConnectionPointRibbonItem As VeltaNoRibbonItem
    Public Property ShowConnectionPointRibbonItem As VeltaNoRibbonItem Implements IVeltaNoUI.ShowConnectionPointRibbonItem
        Get
            Return _ShowConnectionPointRibbonItem
        End Get
        Set(value As VeltaNoRibbonItem)
            _ShowConnectionPointRibbonItem = value
        End Set
    End Property
    Private _ZoomWindowEnabled As Boolean = False

    Public Property ZoomWindowEnabled As Boolean Implements IVeltaNoUI.ZoomWindowEnabled
        Get
            Return _ZoomWindowEnabled
        End Get
        Set(value As Boolean)
            _ZoomWindowEnabled = value
        End Set
    End Property

    Private _GraphicalDisplayZoomAllRibbonItem As VeltaNoRibbonItem
    Public Property GraphicalDisplayZoomAllRibbonItem As VeltaNoRibbonItem Implements IVeltaNoUI.GraphicalDisplayZoomAllRibbonItem
        Get
            Return _GraphicalDisplayZoomAllRibbonItem
        End Get
        Set(value As VeltaNoRibbonItem)
            _GraphicalDisplayZoomAllRibbonItem = value
        End Set
    End Property

    Private _GraphicalDisplayZoomWindowRibbonItem As VeltaNoRibbonItem
    Public Property GraphicalDisplayZoomWindowRibbonItem As VeltaNoRibbonItem Implements IVeltaNoUI.GraphicalDisplayZoomWindowRibbonItem
        Get
            Return _GraphicalDisplayZoomWindowRibbonItem
        End Get
        Set(value As VeltaNoRibbonItem)
            _GraphicalDisplayZoomWindowRibbonItem = value
        End Set
    End Property

    Private _OptionHighlightRibbonItem As VeltaNoRibbonItem

    Public Property OptionHighlightRibbonItem As VeltaNoRibbonItem Implements IVeltaNoUI.OptionHighlightRibbonItem
        Get
            Return _OptionHighlightRibbonItem
        End Get
        Set(value As VeltaNoRibbonItem)
            _OptionHighlightRibbonItem = value
        End Set
    End Property

    ''' <summary>
    ''' Overridable. The base version borrows the title blocks of the first editor form found in the
    ''' session's opened UIs, and returns an empty dictionary when no editor is open.
    ''' </summary>
    Public Overridable ReadOnly Property DefaultTitleBlocks(SheetClass As VeltaNoClass) As VeltaNoDictionary Implements IVeltaNoUI.DefaultTitleBlocks
        Get
            Dim ReturnDictionary As New VeltaNoDictionary


            Dim ReferenceEditor As VeltaNoEditorForm = TryCast(GetOpenedEditor(), VeltaNoEditorForm)


            If ReferenceEditor IsNot Nothing Then
                ReturnDictionary = ReferenceEditor.DefaultTitleBlocks(SheetClass)
            End If

            Return ReturnDictionary
        End Get
    End Property
    Private _ActiveDrawingObjectRibbonItem As VeltaNoRibbonItem

    Public Property ActiveDrawingObjectRibbonItem As VeltaNoRibbonItem Implements IVeltaNoUI.ActiveDrawingObjectRibbonItem
        Get
            Return _ActiveDrawingObjectRibbonItem
        End Get
        Set(value As VeltaNoRibbonItem)
            _ActiveDrawingObjectRibbonItem = value
        End Set
    End Property
    Private _UserActionInProcess As Boolean

    Public Overridable Property UserActionInProcess As Boolean Implements IVeltaNoUI.UserActionInProcess
        Get
            Return _UserActionInProcess
        End Get
        Set(value As Boolean)
            _UserActionInProcess = value
        End Set
    End Property
    Private _ElasticStartPoint As VeltaNoElasticStartPoint

    Public Property ElasticStartPoint As VeltaNoElasticStartPoint
        Get
            Return _ElasticStartPoint
        End Get
        Set(value As VeltaNoElasticStartPoint)
            _ElasticStartPoint = value
        End Set
    End Property

    ''' <summary>
    ''' Protected and WithEvents so derived forms can place the bar and handle its events. The
    ''' SetLast* methods and SetUIAfterMultiSelect write into it.
    ''' </summary>
    Protected WithEvents _Statusbar As New VeltaNoStatusBar
    Public Overridable ReadOnly Property Statusbar As VeltaNoStatusBar
        Get
            Return _Statusbar
        End Get
    End Property
    ''' <summary>
    ''' Highlighting counts as on only while the option-highlight ribbon item exists and has
    ''' Selected status.
    ''' </summary>
    Public ReadOnly Property OptionsHighlighted As Boolean Implements IVeltaNoUI.OptionsHighlighted
        Get

            If OptionHighlightRibbonItem Is Nothing Then
                Return False
            Else
                Select Case OptionHighlightRibbonItem.Status
                    Case VeltaNoRibbonItem.Statuses.Selected
                        Return True
                    Case Else
                        Return False
                End Select
            End If
        End Get
    End Property
    ''' <summary>
    ''' Filled by SetHighlightPerOption. Each key is a selected option or revision, and each value
    ''' holds the sub-objects that are valid because of that option, or that were born with that
    ''' revision.
    ''' </summary>
    Private _ObjectsPerOptionOrRevision As New Dictionary(Of VeltaNoObject, VeltaNoDictionary)

    Public ReadOnly Property ObjectsPerOptionOrRevision As Dictionary(Of VeltaNoObject, VeltaNoDictionary)
        Get
            Return _ObjectsPerOptionOrRevision
        End Get
    End Property
    Private _SourceNavigationObject As VeltaNoWorkObject

    Public Property SourceNavigationObject As VeltaNoWorkObject Implements IVeltaNoUI.SourceNavigationObject
        Get
            Return _SourceNavigationObject
        End Get
        Set(value As VeltaNoWorkObject)
            _SourceNavigationObject = value
        End Set
    End Property
    Private _DisplayLargeCursorCrossItem As VeltaNoRibbonItem

    Protected Property DisplayLargeCursorCrossItem As VeltaNoRibbonItem
        Get
            Return _DisplayLargeCursorCrossItem
        End Get
        Set(value As VeltaNoRibbonItem)
            _DisplayLargeCursorCrossItem = value
        End Set
    End Property
    Public ReadOnly Property DisplayLargeCursorCross As Boolean Implements IVeltaNoUI.DisplayLargeCursorCross
        Get
            If DisplayLargeCursorCrossItem Is Nothing Then
                Return False
            Else
                Select Case DisplayLargeCursorCrossItem.Status
                    Case VeltaNoRibbonItem.Statuses.Selected
                        Return True
                    Case Else
                        Return False
                End Select
            End If
        End Get
    End Property
    Private _ControlUnderMouse As IVeltaNoScrollableControl

    Public Property ControlUnderMouse As IVeltaNoScrollableControl Implements IVeltaNoUI.ControlUnderMouse
        Get
            Return _ControlUnderMouse
        End Get
        Set(value As IVeltaNoScrollableControl)
            _ControlUnderMouse = value
        End Set
    End Property
    ''' <summary>
    ''' The base form has no library editor; a derived form that hosts one overrides this.
    ''' </summary>
    Public Overridable ReadOnly Property LibraryEditor As IVeltaNoLibraryEditor Implements IVeltaNoUI.LibraryEditor
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Protected so derived constructors can keep the flag raised while they finish their own
    ''' setup.
    ''' </summary>
    Protected _Initialising As Boolean = False

    Public ReadOnly Property Initialising As Boolean
        Get
            Return _Initialising
        End Get
    End Property

    ''' <summary>
    ''' A single shared array, so every form instance reads and replaces the same custom colour
    ''' values.
    ''' </summary>
    Private Shared _CustomColors As Integer()

    Public Shared Property CustomColors As Integer()
        Get
            Return _CustomColors
        End Get
        Set(value As Integer())
            _CustomColors = value
        End Set
    End Property


    ''' <summary>
    ''' The existing summary describes intent; here the value is only stored and read back.
    ''' </summary>
    Private _CancelSelectionOnDoubleClick As Boolean = False
    ''' <summary>
    ''' In case where an object is selected through double click action, subsequently displayed UIs should cancel selection with double click
    ''' </summary>
    Public Property CancelSelectOnDoubleClick As Boolean Implements IVeltaNoUI.CancelSelectOnDoubleClick
        Get
            Return _CancelSelectionOnDoubleClick
        End Get
        Set(value As Boolean)
            _CancelSelectionOnDoubleClick = value
        End Set
    End Property

    ''' <summary>
    ''' Reads a shared flag on the tooltip viewer, so every form reports the same answer.
    ''' </summary>
    Public ReadOnly Property ToolTipShown As Boolean Implements IVeltaNoUI.ToolTipShown
        Get
            Return VeltaNoToolTipViewer.ToolTipWindowShown
        End Get
    End Property

#End Region
#End Region

#Region "Function related to functionCall and ribbon commands"


    ''' <summary>
    ''' Dispatch is by exact, case-sensitive string match on the item's FunctionCall, and unknown
    ''' strings do nothing. Most commands are bracketed by InitialiseUserFunctionCall and
    ''' CloseUserFunctionCall using the same string. Where the Initialise result is tested, the
    ''' command runs only if the session allows it; where it is not tested, the command always runs.
    ''' A True second argument to Initialise suspends refresh, and a True second argument to Close
    ''' forces one.
    ''' </summary>
    Public Overridable Sub ExecuteFunctionCall(RibbonItem As VeltaNoRibbonItem, Optional MultiItems As Boolean = False) Implements IVeltaNoUI.ExecuteFunctionCall, IVeltaNoMenuCaller.ExecuteFunctionCall
        Select Case RibbonItem.FunctionCall
            Case "ZoomAll"

                ZoomAll()

            Case "ZoomWindow"
                ' Any open user function call of the same name is closed before the zoom starts,
                ' and no Initialise bracket is used for this command.
                VeltaNoGlobalStuff.Session.CloseUserFunctionCall(RibbonItem.FunctionCall)
                ZoomWindow(RibbonItem)

            Case "HighlightPerOption"
                ' If the session refuses the call, the toggle is set back to Unselected, so the
                ' ribbon never shows highlighting as on when no highlight map was built.
                If InitialiseUserFunctionCall("HighlightPerOption") = True Then
                    SetHighlightPerOption()
                    CloseUserFunctionCall("HighlightPerOption")
                Else
                    RibbonItem.Status = VeltaNoRibbonItem.Statuses.Unselected
                End If

            Case "Refresh"
                FormRefresh()
            ' The connection-point commands all use GroupConnectionPoints. Without a class name it
            ' uses "Connection point group"; the contact variants pass "NO", "NC" or "PWR - NO",
            ' and each of those falls back to "Connection point group" when no class of that name
            ' exists.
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

            ' The literal "FreezeTasg" must stay identical to the function call given to the
            ' Freeze ID ribbon item in GetRibbonTemplate, because matching is by exact string.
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

            ' The group-stack command forces a refresh on close because GroupStackTerminals can
            ' restructure a whole terminal strip.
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

            Case "cstSortTerminalsByWireNumber"
                InitialiseUserFunctionCall("cstSortTerminalsByWireNumber", True)
                SortTerminalsByWireNumber()
                CloseUserFunctionCall("cstSortTerminalsByWireNumber")

            Case "SortAccordingToSideAItems"
                InitialiseUserFunctionCall("SortAccordingToSideAItems", True)
                SortTerminalsByConnectedItems(VeltaNoTerminalStrip.Sides.SideA)
                CloseUserFunctionCall("SortAccordingToSideAItems")

            Case "SortAccordingToSideBItems"
                InitialiseUserFunctionCall("SortAccordingToSideBItems", True)
                SortTerminalsByConnectedItems(VeltaNoTerminalStrip.Sides.SideB)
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


            ' Opening a file changes no model data, so it runs without the Initialise and Close
            ' bracket.
            Case cstOpenFile

                OpenFileFromFileProperty()

            Case "DefineKeyBoardShortCut"
                ' The ribbon toggles this item's Status, and Refresh reads that Status to show or
                ' hide the dark overlay that asks the user to pick a button or press a shortcut.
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

    Private Sub UnassignedSelectedIOsFromDevice()
        ' Every selected item must be an assigned I/O with a non-blank description, otherwise
        ' nothing happens; this is the same test that decides whether the ribbon shows the
        ' command.
        If AreAssignedIOsSelected() = False Then Exit Sub   'Operation not permitted

        Dim ReferenceRootObject As VeltaNoObject = Nothing

        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceIO As VeltaNoPLCIO = TryCast(Item.SourceVeltaNoObject, VeltaNoPLCIO)
            If ReferenceIO IsNot Nothing Then
                ' Only the root object of the last I/O processed is kept, and its caches are reset
                ' once after the loop instead of once per I/O.
                ReferenceRootObject = ReferenceIO.RootObject

                ReferenceIO.UnassignIOFromDevice()
            End If
        Next

        If ReferenceRootObject IsNot Nothing Then ReferenceRootObject.ResetCashedValues(True)

    End Sub
    Private Sub AssignIOsToDevice()
        Dim SelectedIOs As VeltaNoDictionary = GetSelectedUnassignedIOs()

        If SelectedIOs.Count = 0 Then Exit Sub

        ' Only the first unassigned I/O is used as the entry point. AssignIOsToDevice on that
        ' object takes over from here, and the dictionary itself is not passed on.
        Dim ReferenceIO As VeltaNoPLCIO = TryCast(SelectedIOs.List(0), VeltaNoPLCIO)

        If ReferenceIO IsNot Nothing Then
            ReferenceIO.AssignIOsToDevice()
        End If
    End Sub
    Private Sub RenumberSelectedWorkObjects()
        Dim SelectedWorkObjects As VeltaNoDictionary = GetSelectedWorkObjectsToRenumber()


        ' GetSelectedWorkObjectsToRenumber already keeps only objects that share the first
        ' object's root. The whole set is therefore handed to that one root's renumbering routine.
        If SelectedWorkObjects Is Nothing OrElse SelectedWorkObjects.Count = 0 Then Exit Sub

        Dim ReferenceWorkObject As VeltaNoWorkObject = TryCast(SelectedWorkObjects.List(0), VeltaNoWorkObject)

        If ReferenceWorkObject IsNot Nothing Then
            ReferenceWorkObject.RootWorkObject.RenumberSelectedWorkObjects(SelectedWorkObjects)
        End If
    End Sub

    Private Sub OpenFileFromFileProperty()
        ' Only the first selected item is examined, and it must be a grid cell.
        If SelectedVeltaNoUIItems.Count < 1 Then Exit Sub
        Dim ReferenceGridCell As VeltaNoGridCell = TryCast(SelectedVeltaNoUIItems.InnerList(0), VeltaNoGridCell)

        If ReferenceGridCell Is Nothing Then Exit Sub

        With ReferenceGridCell
            ' Select Case True tests its cases top to bottom and stops at the first match. So the
            ' null check on the value holder protects the later cases that read it, and the file
            ' must exist with an extension the environment allows before Process.Start is reached.
            Select Case True
                Case .SourceVeltaNoValueHolder Is Nothing
                    Exit Sub
                Case .SourceVeltaNoValueHolder.ValueType <> VeltaNoSetting.Types.FileNameSelect
                    Exit Sub
                Case IO.File.Exists(.SourceVeltaNoValueHolder.GetValue(.ParentRow.SourceVeltaNoWorkObject)) = False
                    Exit Sub
                Case VeltaNoGlobalStuff.Session.Environment.IsFileExtensionAllowed(IO.Path.GetExtension(.SourceVeltaNoValueHolder.GetValue(.ParentRow.SourceVeltaNoWorkObject))) = False
                    Exit Sub
                Case Else

                    Try
                        ' Process.Start hands the path to the operating system shell. Any failure
                        ' is reported to the user with the path and exception message instead of
                        ' propagating.
                        Process.Start(.SourceVeltaNoValueHolder.GetValue(.ParentRow.SourceVeltaNoWorkObject))
                    Catch ex As Exception
                        Session.ShowMessage("There was an issue trying to open the file:" & vbNewLine & vbNewLine & .SourceVeltaNoValueHolder.GetValue(.ParentRow.SourceVeltaNoWorkObject) & vbNewLine & vbNewLine & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try

            End Select
        End With

    End Sub

    Private Sub AddSleevingToSelectedHarnessBranches()
        ' Asking only for branches without sleeving means running the command twice does not add a
        ' second sleeving to the same branch.
        For Each ReferencehbBranch As VeltaNoHarnessBranch In GetSelectedHarnessBranchesFromConnection(True).List
            ReferencehbBranch.AddWorkObject("Sleeving")
        Next
        ' The ribbon is rebuilt on the session's active UI, which may be a different form from
        ' this one.
        If VeltaNoGlobalStuff.Session.ActiveUI IsNot Nothing Then
            VeltaNoGlobalStuff.Session.ActiveUI.SetRibbon()
        End If
    End Sub

    Private Sub TransferSelectedCableWiresInTwistedGroup()
        ' The same-cable test is repeated here so the command does nothing if the selection
        ' changed after the ribbon was built.
        If AreSelectedObjectsWiresOfTheSameCable() = False Then Exit Sub

        Dim SelectedWires As New VeltaNoDictionary
        Dim WiresToTwist As New VeltaNoDictionary

        Dim ReferenceCable As VeltaNoCable = Nothing

        ' First pass: wires selected directly. Wires with no parent cable are skipped, and the
        ' first cable seen becomes the reference.
        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceWire As VeltaNoWire = TryCast(Item.SourceVeltaNoObject, VeltaNoWire)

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

        ' Second pass: every wire associated with a selected connection must belong to the same
        ' cable. A wire from another cable aborts the command before any change is made.
        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceConnection As VeltaNoConnection = TryCast(Item.SourceVeltaNoObject, VeltaNoConnection)
            If ReferenceConnection IsNot Nothing Then

                For Each ReferenceWire As VeltaNoWire In ReferenceConnection.AssociatedWires(Nothing).List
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

        ' Reached only when every collected wire shares ReferenceCable, so the cable receives the
        ' whole set in one call.
        ReferenceCable.TransferInTwistedGroup(WiresToTwist)

    End Sub

    Private Sub ResolveTerminalsConnectedTo()
        Dim SelectedJunctions As VeltaNoDictionary = GetSelectedTerminalJunctions()

        ' When no junction rows are selected, each selected terminal row is expanded into all of
        ' its junctions. For example, two selected terminals with 2 and 3 junctions give 5
        ' junctions to resolve.
        If SelectedJunctions.Count = 0 Then
            Dim TerminalsToConsider As VeltaNoDictionary = GetSelectedTerminals()

            For Each ReferenceTerminal As VeltaNoTerminal In TerminalsToConsider.List
                For Each ReferenceJunction As VeltaNoTerminalJunction In ReferenceTerminal.Junctions.List
                    SelectedJunctions.Add(ReferenceJunction)
                Next
            Next
        End If

        ' The work is handed to a threading-process object built from the junction set; nothing
        ' else is done with the instance here.
        Dim ReferenceThreadingProcess As New VeltaNoTStripResolveThreadingProcess(SelectedJunctions)
    End Sub

    Private Sub SortTerminalsByConnectedItems(Side As VeltaNoTerminalStrip.Sides)
        Dim SelectedTerminals As VeltaNoDictionary = GetSelectedTerminals()

        ' Sorting needs at least two terminal rows; graphical items do not count, because
        ' GetSelectedTerminals reads only grid rows.
        If SelectedTerminals.Count < 2 Then Exit Sub

        Dim ReferenceTerminal As VeltaNoTerminal = TryCast(SelectedTerminals.List(0), VeltaNoTerminal)

        If ReferenceTerminal Is Nothing Then Exit Sub


        ' The first terminal's strip performs the sort for the whole selection, and a terminal
        ' with no strip leaves the command as a no-op.
        If ReferenceTerminal.ParentTerminalStrip IsNot Nothing Then
            ReferenceTerminal.ParentTerminalStrip.SortTerminalsByConnectedComponent(SelectedTerminals, Side)
        End If
    End Sub
    Private Sub BridgeTerminalWithSameNetOnTerminalStrip()
        Dim SelectedTerminals As VeltaNoDictionary = GetSelectedTerminals()

        If SelectedTerminals.Count < 2 Then Exit Sub

        Dim ReferenceTerminal As VeltaNoTerminal = TryCast(SelectedTerminals.List(0), VeltaNoTerminal)

        If ReferenceTerminal Is Nothing Then Exit Sub


        ' Bridging is delegated to the first terminal's strip, which receives every selected
        ' terminal.
        If ReferenceTerminal.ParentTerminalStrip IsNot Nothing Then
            ReferenceTerminal.ParentTerminalStrip.BridgeTerminalWithSameNet(SelectedTerminals)
        End If

    End Sub
    Private Sub SortTerminalsByWireNumber()
        Dim SelectedTerminals As VeltaNoDictionary = GetSelectedTerminals()

        If SelectedTerminals.Count < 2 Then Exit Sub

        Dim ReferenceTerminal As VeltaNoTerminal = TryCast(SelectedTerminals.List(0), VeltaNoTerminal)

        If ReferenceTerminal Is Nothing Then Exit Sub


        ' Sorting by wire number is also delegated to the first terminal's strip.
        If ReferenceTerminal.ParentTerminalStrip IsNot Nothing Then
            ReferenceTerminal.ParentTerminalStrip.SortTerminalsByNet(SelectedTerminals)
        End If
    End Sub
    Private Sub AssignToTerminalStrip()
        Dim SelectedTerminals As New VeltaNoDictionary
        Dim AlternativeStartObject As VeltaNoWorkObject = Nothing

        ' Terminals come from grid rows, or from graphical terminal-junction items through their
        ' junction's parent terminal. Other items are ignored.
        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList

            Dim ReferenceRow As VeltaNoGridRow = TryCast(Item, VeltaNoGridRow)
            Dim ReferenceItem As VeltaNoGraphicalEditorItem = TryCast(Item, VeltaNoGraphicalEditorItem)
            Dim ReferenceSingleTerminal As VeltaNoTerminal = Nothing

            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferenceSingleTerminal = TryCast(ReferenceRow.SourceVeltaNoObject, VeltaNoTerminal)

                Case ReferenceItem IsNot Nothing
                    Dim ReferenceGItem As VeltaNoGraphicalTerminalJunction = TryCast(Item.SourceVeltaNoObject, VeltaNoGraphicalTerminalJunction)
                    If ReferenceGItem IsNot Nothing AndAlso ReferenceGItem.RepresentedJunction IsNot Nothing Then

                        ReferenceSingleTerminal = ReferenceGItem.RepresentedJunction.ParentTerminal

                    End If
            End Select


            If ReferenceSingleTerminal IsNot Nothing Then
                ' The root work object of the first non-root terminal becomes the starting point
                ' of the explorer. If every terminal is itself a root object, or none is selected,
                ' nothing happens.
                If AlternativeStartObject Is Nothing Then
                    If ReferenceSingleTerminal.IsRootObject = False Then
                        AlternativeStartObject = ReferenceSingleTerminal.RootWorkObject
                    End If
                End If

                SelectedTerminals.Add(ReferenceSingleTerminal)
            End If
        Next

        If AlternativeStartObject Is Nothing Then Exit Sub

        Dim SelectedExplorerQueries As Dictionary(Of String, VeltaNoExplorerQuery)
        SelectedExplorerQueries = AlternativeStartObject.Class.AllClassQueries

        Dim FilterQuery As VeltaNoExplorerQuery = Nothing

        ' The explorer is filtered with the starting class's "Terminal Strips" query when that
        ' class defines one; otherwise no filter is applied.
        If SelectedExplorerQueries.ContainsKey("Terminal Strips") Then

            FilterQuery = SelectedExplorerQueries("Terminal Strips")
        End If


        Dim SelectedObjects As List(Of VeltaNoObject) = ShowExplorer(AlternativeStartObject, VeltaNoInterfaces.VeltaNoViewSetups.FlatView, VeltaNoInterfaces.TreeViewSetups.NoTree, "", FilterQuery, True, "", False, False, Nothing)

        If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub

        ' Only the first object picked is used, and it must be a terminal strip.
        Dim ReferenceTerminalStrip As VeltaNoTerminalStrip = TryCast(SelectedObjects(0), VeltaNoTerminalStrip)

        If ReferenceTerminalStrip Is Nothing Then Exit Sub

        Dim AssignedTerminals As List(Of VeltaNoObject)


        ' The session clipboard is cleared before the cuts, so the paste below contains only these
        ' terminals and nothing left over from an earlier copy.
        VeltaNoGlobalStuff.Session.ClipBoard.Clear()
        For Each ReferenceTerminal As VeltaNoTerminal In SelectedTerminals.List
            ReferenceTerminal.Cut()
        Next


        ' Cut and paste moves the terminals into the chosen strip. The pasted objects are returned
        ' so their bridges and parent strips can be fixed up afterwards.
        AssignedTerminals = ReferenceTerminalStrip.Paste(False, False, True)


        Dim ReferenceDictionary As New VeltaNoDictionary

        For Each ReferenceObject As VeltaNoObject In AssignedTerminals
            Dim ReferenceTerminal As VeltaNoTerminal = TryCast(ReferenceObject, VeltaNoTerminal)

            If ReferenceTerminal IsNot Nothing Then
                ' Each moved terminal's new parent strip is collected so its caches can be reset
                ' once after all moves.
                ReferenceDictionary.Add(ReferenceTerminal.ParentTerminalStrip)

                For Each ReferenceJunction As VeltaNoTerminalJunction In ReferenceTerminal.Junctions.List
                    ' The linked objects are copied into a new dictionary before the loop, because
                    ' unlinking inside the loop changes the live link list.
                    Dim SelectedConnectionPorts As New VeltaNoDictionary(ReferenceJunction.BridgeConnectionPort.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.Both))

                    For Each ConnectedObject As VeltaNoObject In SelectedConnectionPorts.List

                        Dim ReferenceConnectionPort As VeltaNoConnectionPort = TryCast(ConnectedObject, VeltaNoConnectionPort)

                        ' In VB, "Is" and "=" have equal precedence and group left to right, so
                        ' this reads as (strip A Is strip B) = False. Only bridges whose far
                        ' junction sits on a different strip are unlinked, in both directions;
                        ' bridges within the new strip survive.
                        If ReferenceConnectionPort IsNot Nothing AndAlso ReferenceConnectionPort.ParentTerminalJunction IsNot Nothing AndAlso ReferenceConnectionPort.ParentTerminalJunction.ParentTerminalStrip Is ReferenceJunction.ParentTerminalStrip = False Then
                            ReferenceJunction.BridgeConnectionPort.UnlinkFrom(ReferenceConnectionPort, VeltaNoRelationalLink.LinkDirections.Both)
                        End If

                    Next
                Next

            End If
        Next

        For Each ReferenceObject As VeltaNoBaseObject In ReferenceDictionary.List

            Dim ReferenceTerminalStrip1 As VeltaNoTerminalStrip = TryCast(ReferenceObject, VeltaNoTerminalStrip)

            If ReferenceTerminalStrip1 IsNot Nothing Then
                ReferenceTerminalStrip1.ResetCashedValues(True)
            End If
        Next

    End Sub

    Private Sub AssignToConnector()
        Dim SelectedConnectorPins As New VeltaNoDictionary
        Dim AlternativeStartObject As VeltaNoWorkObject = Nothing

        ' Pins come from grid rows, or from graphical connector-pin items through their
        ' represented pin. The root work object of the first non-root pin becomes the explorer's
        ' starting point.
        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceRow As VeltaNoGridRow = TryCast(Item, VeltaNoGridRow)
            Dim ReferenceItem As VeltaNoGraphicalEditorItem = TryCast(Item, VeltaNoGraphicalEditorItem)
            Dim ReferencePin As VeltaNoConnectorPin = Nothing

            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferencePin = TryCast(ReferenceRow.SourceVeltaNoObject, VeltaNoConnectorPin)

                Case ReferenceItem IsNot Nothing
                    Dim ReferenceGItem As VeltaNoGraphicalConnectorPin = TryCast(Item.SourceVeltaNoObject, VeltaNoGraphicalConnectorPin)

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

        Dim SelectedExplorerQueries As Dictionary(Of String, VeltaNoExplorerQuery)
        SelectedExplorerQueries = AlternativeStartObject.Class.AllClassQueries

        Dim FilterQuery As VeltaNoExplorerQuery = Nothing

        ' The "All Connectors" class query filters the explorer when the starting class defines
        ' it.
        If SelectedExplorerQueries.ContainsKey("All Connectors") Then

            FilterQuery = SelectedExplorerQueries("All Connectors")
        End If


        Dim SelectedObjects As List(Of VeltaNoObject) = ShowExplorer(AlternativeStartObject, VeltaNoInterfaces.VeltaNoViewSetups.TreeView, VeltaNoInterfaces.TreeViewSetups.NoTree, "", FilterQuery, True, "", False, False, Nothing)

        If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub

        ' Only the first object picked is used, and it must be a connector; each collected pin is
        ' then assigned to it one at a time.
        Dim ReferenceConnector As VeltaNoConnector = TryCast(SelectedObjects(0), VeltaNoConnector)

        If ReferenceConnector Is Nothing Then Exit Sub

        For Each ReferenceConnectorPin As VeltaNoConnectorPin In SelectedConnectorPins.List
            ReferenceConnector.AssignConnectorPin(ReferenceConnectorPin)
        Next

    End Sub

    Private Sub GroupStackTerminals()
        Dim ReferenceTerminalStrip As VeltaNoTerminalStrip = Nothing
        Dim SelectedTerminals As New VeltaNoDictionary

        ' Only grid rows are read, so graphical selections never reach the stacking dialog; the
        ' ribbon hides this command for all-graphical selections.
        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceTerminal As VeltaNoTerminal = Nothing
            Dim ReferenceRow As VeltaNoGridRow = TryCast(Item, VeltaNoGridRow)
            Dim ReferenceItem As VeltaNoGraphicalEditorItem = TryCast(Item, VeltaNoGraphicalEditorItem)

            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferenceTerminal = TryCast(ReferenceRow.SourceVeltaNoObject, VeltaNoTerminal)

            End Select

            If ReferenceTerminal IsNot Nothing Then
                ' Each terminal must have exactly one junction. A terminal that is already stacked
                ' stops the whole command with a message and no change.
                If ReferenceTerminal.Junctions.Count <> 1 Then
                    ShowMessage("Only single level terminals should be selected when attempting a group stack operation.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                Else
                    SelectedTerminals.Add(ReferenceTerminal)

                    If ReferenceTerminalStrip Is Nothing Then
                        ReferenceTerminalStrip = ReferenceTerminal.ParentTerminalStrip
                    Else
                        ' All terminals must share the first terminal's strip. A terminal from
                        ' another strip aborts with a message before the dialog opens.
                        If ReferenceTerminal.ParentTerminalStrip IsNot ReferenceTerminalStrip Then
                            ShowMessage("Only terminals that belong to the same terminal strip can be group stacked.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Exit Sub
                        End If
                    End If
                End If
            End If
        Next

        If SelectedTerminals.Count = 0 Then Exit Sub

        Dim ReferenceInputWindow As VeltaNoTerminalStripStackForm

        ReferenceInputWindow = New VeltaNoTerminalStripStackForm(Session.Messages.GetMessage("VeltaNoGridRow_StackTerminalStrip"))
        ReferenceInputWindow.ShowDialog()
        ' An empty response (window closed) or "Cancel" ends the command.
        If ReferenceInputWindow.Response = "" Or ReferenceInputWindow.Response = "Cancel" Then Exit Sub

        Dim ReferenceProcess As VeltaNoGroupStackThreadingProcess
        Dim NumberOfLevels As Integer
        Dim Order As VeltaNoTerminalStrip.TerminalStackingMethods

        ' Two gives 2 levels, Three gives 3, and any other choice gives 4.
        Select Case ReferenceInputWindow.IndicatedLavels
            Case VeltaNoTerminalStripStackForm.Levels.Two
                NumberOfLevels = 2
            Case VeltaNoTerminalStripStackForm.Levels.Three
                NumberOfLevels = 3
            Case Else
                NumberOfLevels = 4
        End Select


        ' An order value outside Sequential and Split leaves Order at its enum default.
        Select Case ReferenceInputWindow.IndicatedOrder
            Case VeltaNoTerminalStripStackForm.Orders.Sequential
                Order = VeltaNoTerminalStrip.TerminalStackingMethods.Sequential
            Case VeltaNoTerminalStripStackForm.Orders.Split
                Order = VeltaNoTerminalStrip.TerminalStackingMethods.Split
        End Select

        ' The stacking runs through the threading-process object, which is closed as soon as it
        ' has been created.
        ReferenceProcess = New VeltaNoGroupStackThreadingProcess(ReferenceTerminalStrip, SelectedTerminals, NumberOfLevels, Order)
        ReferenceProcess.Close()


    End Sub
    ''' <summary>
    ''' The ShowMessage parameter hides the ShowMessage method inside this body, which is why the
    ''' calls below are qualified with Me.
    ''' </summary>
    Private Sub FreezeTagsForSelectedItems(Optional Freeze As Boolean = True, Optional ShowMessage As Boolean = True)

        ' With an empty selection this check returns True; the loop then does nothing, but the
        ' confirmation message is still shown.
        If AreSelectedObjectsTagFreezable() = False Then Exit Sub

        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceWorkObject As VeltaNoWorkObject = TryCast(Item.SourceVeltaNoObject, VeltaNoWorkObject)

            If ReferenceWorkObject IsNot Nothing Then
                ReferenceWorkObject.ProcessFreezeOnRelatedObject(Freeze)
            End If
        Next

        If ShowMessage Then
            If Freeze = True Then
                ' The <br> tags are passed through in the text for the message box to render as
                ' line breaks.
                Me.ShowMessage("Selected items' ID frozen.<br><br>Renumbering process will no longer apply to these items.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                Me.ShowMessage("Selected items' ID thawed.<br><br>Renumbering process will now apply to these items.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
    End Sub
    Private Sub MergeSelectedTerminals()

        Dim AllTerminals As New VeltaNoDictionary
        Dim TerminalStrip As VeltaNoTerminalStrip = Nothing

        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceRow As VeltaNoGridRow = TryCast(Item, VeltaNoGridRow)
            Dim ReferenceGraphicalItem As VeltaNoGraphicalEditorItem = TryCast(Item, VeltaNoGraphicalEditorItem)
            Dim ReferenceTerminal As VeltaNoTerminal = Nothing

            ' A selected item that is neither a grid row nor a graphical editor item aborts the
            ' merge; rows or junction items that yield no terminal are just skipped.
            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferenceTerminal = TryCast(ReferenceRow.SourceVeltaNoObject, VeltaNoTerminal)

                Case ReferenceGraphicalItem IsNot Nothing
                    Dim ReferenceItem As VeltaNoGraphicalTerminalJunction = TryCast(Item.SourceVeltaNoObject, VeltaNoGraphicalTerminalJunction)
                    If ReferenceItem IsNot Nothing AndAlso ReferenceItem.RepresentedJunction IsNot Nothing Then
                        ReferenceTerminal = ReferenceItem.RepresentedJunction.ParentTerminal
                    End If
                Case Else
                    Exit Sub
            End Select

            If ReferenceTerminal IsNot Nothing Then
                ' The strip of the last terminal seen does the merge for all collected terminals.
                TerminalStrip = ReferenceTerminal.ParentTerminalStrip

                AllTerminals.Add(ReferenceTerminal)
            End If

        Next

        If TerminalStrip IsNot Nothing Then
            TerminalStrip.MergeTerminals(AllTerminals)
        End If

        ' The ribbon is rebuilt because merged terminals now count as stacked, which switches the
        ' stack and unstack commands.
        SetRibbon()
    End Sub

    Private Sub UnstackSelectedTerminals()
        Dim AllTerminals As New VeltaNoDictionary

        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceRow As VeltaNoGridRow = TryCast(Item, VeltaNoGridRow)
            Dim ReferenceGraphicalItem As VeltaNoGraphicalEditorItem = TryCast(Item, VeltaNoGraphicalEditorItem)
            Dim ReferenceTerminal As VeltaNoTerminal = Nothing

            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferenceTerminal = TryCast(ReferenceRow.SourceVeltaNoObject, VeltaNoTerminal)

                Case ReferenceGraphicalItem IsNot Nothing
                    Dim ReferenceItem As VeltaNoGraphicalTerminalJunction = TryCast(Item.SourceVeltaNoObject, VeltaNoGraphicalTerminalJunction)
                    If ReferenceItem IsNot Nothing AndAlso ReferenceItem.RepresentedJunction IsNot Nothing Then
                        ReferenceTerminal = ReferenceItem.RepresentedJunction.ParentTerminal
                    End If
                Case Else
                    Exit Sub
            End Select

            If ReferenceTerminal IsNot Nothing Then
                ' Only terminals with more than one junction are already stacked; single-level
                ' terminals are left out of the unstack set.
                If ReferenceTerminal.Junctions.Count > 1 Then
                    AllTerminals.Add(ReferenceTerminal)
                End If
            End If
        Next

        ' The unstack runs through the threading-process object, which is closed at once; the
        ' ribbon is then rebuilt because the stacked state has changed.
        Dim ReferenceProcess As New VeltaNoUnstackThreadingProcess(AllTerminals)
        ReferenceProcess.Close()

        SetRibbon()
    End Sub

    Protected Overridable Sub CreateComponentClass()
        Dim Component As VeltaNoClass = Nothing
        ' Holding Shift lets the user pick the base class from the environment's "Work field class
        ' list" query; otherwise the class named "Component" is used. The query is read with the
        ' dictionary indexer, so it must exist in the environment.
        If My.Computer.Keyboard.ShiftKeyDown = True Then
            Dim ExplorerQueries As Dictionary(Of String, VeltaNoExplorerQuery) = VeltaNoGlobalStuff.Session.Environment.ExplorerQueries
            Dim SelectionQuery As VeltaNoExplorerQuery = ExplorerQueries("Work field class list")

            Dim SelectedObjects As List(Of VeltaNoObject) = ShowExplorer(VeltaNoGlobalStuff.Session.Environment, VeltaNoInterfaces.VeltaNoViewSetups.FlatView, VeltaNoInterfaces.TreeViewSetups.NoTree, "", SelectionQuery, True, "", False, False, Nothing)
            If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub
            Component = TryCast(SelectedObjects(0), VeltaNoClass)

        Else
            Component = VeltaNoGlobalStuff.Session.Environment.GetClassByName("Component")
        End If

        'In case we are not working with a valid Component class, we exit the sub right away
        If Component Is Nothing OrElse Component.IsSubClassOf("Work field classes") = False Then
            Exit Sub
        End If

        'We create a new class using the Component
        Dim NewClassName = ""
        Dim ValidClassName As Boolean = False
        ' The prompt repeats until a name is both non-blank and not already in the environment's
        ' class list. Each retry shows the previous entry, and a blank or cancelled answer ends
        ' the command.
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
        Dim NewComponentClass As New VeltaNoClass(Component, NewClassName, False, False, False)
        ' The new class gets two VeltaNoObject-typed settings, "Root" and "IEC Root", before it is
        ' shown in the explorer for further editing.
        NewComponentClass.AddSetting("Root", VeltaNoSetting.Types.VeltaNoObject, "", False, False, True)
        NewComponentClass.AddSetting("IEC Root", VeltaNoSetting.Types.VeltaNoObject, "", False, False, True)

        ShowExplorer(NewComponentClass, VeltaNoInterfaces.VeltaNoViewSetups.FlatView, VeltaNoInterfaces.TreeViewSetups.ThreeView)
    End Sub


    Private Sub GroupConnectionPoints(Optional ClassName As String = Nothing)
        Dim SelectedConnectionPoints As VeltaNoDictionary = GetSelectedConnectionPoints()

        ' Grouping needs at least two selected connection points.
        If SelectedConnectionPoints.Count < 2 Then Exit Sub

        Dim ReferenceClass As VeltaNoClass = Nothing

        If ClassName Is Nothing Then
            ReferenceClass = VeltaNoGlobalStuff.Session.Environment.GetClassByName("Connection point group")

            ' Holding Shift lets the user choose a subclass of "Connection point group" through
            ' that class's "SubClassList" query. A pick that is not such a subclass ends the
            ' command.
            If My.Computer.Keyboard.ShiftKeyDown = True Then
                Dim SelectionQuery As VeltaNoExplorerQuery = ReferenceClass.ExplorerQueries(Nothing)("SubClassList")

                Dim SelectedObjects As List(Of VeltaNoObject) = ShowExplorer(ReferenceClass, VeltaNoInterfaces.VeltaNoViewSetups.FlatView, VeltaNoInterfaces.TreeViewSetups.NoTree, "", SelectionQuery, True, "", False, False, Nothing)
                If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub
                ReferenceClass = TryCast(SelectedObjects(0), VeltaNoClass)
                If ReferenceClass Is Nothing OrElse ReferenceClass.IsSubClassOf("Connection point group") = False Then Exit Sub
            End If
        Else
            ReferenceClass = VeltaNoGlobalStuff.Session.Environment.GetClassByName(ClassName)
            If ReferenceClass Is Nothing Then ReferenceClass = VeltaNoGlobalStuff.Session.Environment.GetClassByName("Connection point group")
        End If

        Dim ReferenceConnectionCarrier As VeltaNoInterfaces.IVeltaNoConnectionPointCarrier = Nothing
        ' Every point must share the first point's top-most connection-point carrier; mixing
        ' workblocks shows an error and makes no change.
        For Each ReferenceConnectionPoint As VeltaNoConnectionPoint In SelectedConnectionPoints.List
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
        ' The new group is created as a work object under the shared carrier, using the chosen
        ' class's name.
        Dim NewConnectionGroup As VeltaNoConnectionPointGroup = TryCast(VeltaNoWorkObject.CreateNewWorkObject(TryCast(ReferenceConnectionCarrier, VeltaNoObject), ReferenceClass.Name), VeltaNoConnectionPointGroup)

        If NewConnectionGroup Is Nothing Then Exit Sub

        For Each ReferenceConnectionPoint As VeltaNoConnectionPoint In SelectedConnectionPoints.List
            ' Each point is linked to the new group under the "GroupedIn" relation.
            ReferenceConnectionPoint.LinkWith(NewConnectionGroup, "GroupedIn")
        Next

        Dim Cancelled As Boolean = False
        ' Cancelled is passed by reference, so ShowExplorer sets it to True when the user cancels
        ' the modal explorer.
        ShowExplorer(NewConnectionGroup, VeltaNoInterfaces.VeltaNoViewSetups.FlatView, VeltaNoInterfaces.TreeViewSetups.ThreeView, "", Nothing, True, "", False, False, Cancelled)

        If Cancelled Then
            ' On cancel, the session's Undo is called to roll back the group creation and links.
            VeltaNoGlobalStuff.Session.Undo(True)
        Else
            Dim ConnectionCarrierAsWorkBlock As VeltaNoWorkBlock = TryCast(ReferenceConnectionCarrier, VeltaNoWorkBlock)

            If ConnectionCarrierAsWorkBlock IsNot Nothing AndAlso ConnectionCarrierAsWorkBlock.RepresentedWorkObject IsNot Nothing Then
                ' When the carrier is a workblock representing a work object, that object is
                ' remapped to the workblock so the new group is taken into account.
                ConnectionCarrierAsWorkBlock.RepresentedWorkObject.MapWithWorkBlock(ConnectionCarrierAsWorkBlock, True)
            End If
        End If
    End Sub
    Protected Overridable Sub FormRefresh()
        ' Session-wide reset: collaborative info, cached values on every opened work object, and
        ' the shared query-result cache are all cleared before the active view repaints.
        VeltaNoGlobalStuff.Session.RefreshCollaborativeInfo()

        For Each ReferenceWorkObject As VeltaNoWorkObject In VeltaNoGlobalStuff.Session.OpenedWorkObjects(Nothing).List
            ReferenceWorkObject.ResetCashedValues(True)
        Next

        VeltaNoQueryResult.CashedQueryResults.Clear()

        Dim ReferenceVeltaNoMDIWorkView As VeltaNoView = TryCast(ActiveView, VeltaNoView)
        Dim ReferenceLibraryEditor As VeltaNoLibraryEditor = TryCast(ActiveView, VeltaNoLibraryEditor)

        Select Case True
            Case ReferenceVeltaNoMDIWorkView IsNot Nothing
                ' Holding Shift also resets validation status. When the view's root is the session
                ' itself, every child work object is reset; otherwise only the view's root object
                ' is.
                If My.Computer.Keyboard.ShiftKeyDown = True Then
                    If ReferenceVeltaNoMDIWorkView.RootObject Is ReferenceVeltaNoMDIWorkView.RootObject.Session Then

                        For Each ReferenceWorkobject As VeltaNoWorkObject In ReferenceVeltaNoMDIWorkView.RootObject.Session.ChildrenWorkObjects.List
                            ReferenceWorkobject.ResetValidationStatus()
                        Next
                    Else
                        ReferenceVeltaNoMDIWorkView.RootObject.ResetValidationStatus()
                    End If
                End If
                ReferenceVeltaNoMDIWorkView.Refresh()
            Case ReferenceLibraryEditor IsNot Nothing
                ReferenceLibraryEditor.Refresh()
            Case Else
                'We do nothing.
        End Select
    End Sub

    Private Sub SetHighlightPerOption() Implements IVeltaNoUI.SetHighlightPerOption
        Try
            ' Any status above -1 from the session makes the method return at once, and because
            ' that exit is inside the Try, the Refresh at the end is skipped too.
            If VeltaNoGlobalStuff.Session.GetViewerStatusForFunctionCall("HighlightPerOption") > -1 Then
                Exit Sub
            End If
            ' The map is cleared before the remaining checks, so turning highlighting off or
            ' emptying the selection leaves no stale entries.
            ObjectsPerOptionOrRevision.Clear()
            If OptionHighlightRibbonItem Is Nothing Then Exit Sub

            If OptionHighlightRibbonItem.Status = VeltaNoRibbonItem.Statuses.Unselected Then Exit Sub

            If SelectedVeltaNoUIItems.Count > 0 Then

                ' Sub-objects are taken from the root work object of the first selected item, and
                ' library roots are excluded from highlighting.
                Dim ReferenceRootObject As VeltaNoWorkObject = SelectedVeltaNoUIItems(0).SourceVeltaNoObject.RootWorkObject
                Dim ReferenceLibrary As VeltaNoLibrary = TryCast(ReferenceRootObject, VeltaNoLibrary)

                If ReferenceRootObject IsNot Nothing AndAlso ReferenceLibrary Is Nothing Then
                    Dim SubVeltaNoObjectDictionary As VeltaNoDictionary = ReferenceRootObject.GetSubVeltaNoObjectsCollection

                    For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                        Dim ReferenceOption As VeltaNoOption = TryCast(Item.SourceVeltaNoObject, VeltaNoOption)
                        Dim ReferenceRevision As VeltaNoRevision = TryCast(Item.SourceVeltaNoObject, VeltaNoRevision)

                        ' An item that is neither an option nor a revision stands for its own
                        ' configuration tools' baseline option, when it has configuration tools.
                        If ReferenceOption Is Nothing AndAlso ReferenceRevision Is Nothing Then
                            If Item.SourceVeltaNoObject.ChildConfigurationTools IsNot Nothing Then ReferenceOption = Item.SourceVeltaNoObject.ChildConfigurationTools.BaseLineOption
                        End If

                        Select Case True
                            Case ReferenceOption IsNot Nothing
                                ' Inactive options add nothing.
                                If ReferenceOption.IsActive = True Then
                                    Dim ReferenceDictionary As New VeltaNoDictionary

                                    For Each ReferenceObject As VeltaNoObject In SubVeltaNoObjectDictionary.List
                                        If ReferenceObject.IsValidBecauseOfOption(ReferenceOption) = True Then
                                            ReferenceDictionary.Add(ReferenceObject)
                                        End If
                                    Next

                                    ' Dictionary.Add throws on a repeated key, for example two
                                    ' selected items resolving to the same baseline option. The
                                    ' outer Catch then ends the fill at that point.
                                    ObjectsPerOptionOrRevision.Add(ReferenceOption, ReferenceDictionary)
                                End If
                            Case ReferenceRevision IsNot Nothing
                                Dim ReferenceDictionary As New VeltaNoDictionary

                                For Each ReferenceObject As VeltaNoObject In SubVeltaNoObjectDictionary.List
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

        ' Reached after a full pass or a swallowed exception; the repaint is what shows the
        ' highlight map.
        Refresh()
    End Sub

    Public Overridable Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate Implements IVeltaNoMenuCaller.GetRibbonTemplate
        ' Called without a template, this creates a new one and binds it to FormRibbon; a caller
        ' that passes a template gets its tabs added to that template instead.
        If UIMenuAndRibbonTemplate Is Nothing Then
            'We then create a new template.
            UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
            FormRibbon.RibbonTemplate = UIMenuAndRibbonTemplate
        End If


        '--> Creates a new tab for Home related functions
        Dim HomeTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")

        ' The Home tab is created before the active view adds its items, so Home keeps its place;
        ' the view may return a different template object, which is then used for the rest.
        If ActiveView IsNot Nothing Then
            UIMenuAndRibbonTemplate = ActiveView.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        End If

        '--> Creates a new section related to Undo/Redo
        Dim HomeRibbonTabUndoRedoSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Undo/Redo")

        Dim UndoRibbonItem As VeltaNoRibbonItem = HomeRibbonTabUndoRedoSection.GetorCreateRibbonItem(, True, "Undo", VeltaNoRibbonItem.Sizes.Small, "Undo", VeltaNoGlobalStuff.Session, "Undo")

        Dim RedoRibbonItem As VeltaNoRibbonItem = HomeRibbonTabUndoRedoSection.GetorCreateRibbonItem(, True, "Redo", VeltaNoRibbonItem.Sizes.Small, "Redo", VeltaNoGlobalStuff.Session, "Redo")

        'We set the undo/redo statuses
        SetUndoRedoStatuses(UIMenuAndRibbonTemplate)


        ' Connection-point grouping goes on the Drawing tab of an editor form or the Home tab of
        ' an explorer form. On any other form type ReferenceTab stays Nothing, so this branch
        ' relies on the form being one of those two.
        If GetSelectedConnectionPoints.Count > 1 Then
            Dim ReferenceTab As VeltaNoRibbonTab = Nothing
            Dim ReferenceSection As VeltaNoRibbonTabSection

            Select Case True
                Case TypeOf (Me) Is VeltaNoEditorForm
                    ReferenceTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Drawing")
                Case TypeOf (Me) Is VeltaNoExplorerForm
                    ReferenceTab = HomeTab
            End Select

            ReferenceSection = ReferenceTab.GetOrCreateSection("Connection points Tools")
            ReferenceSection.GetorCreateRibbonItem(, True, cstGroupConnectionPoints, VeltaNoRibbonItem.Sizes.Large, "Group connection points together", Me, cstGroupConnectionPoints)
        End If




        Dim CatalogueTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Catalogue tools")

        Dim ClasstSection As VeltaNoRibbonTabSection = CatalogueTab.GetOrCreateSection("Class tools")

        ClasstSection.GetorCreateRibbonItem(, True, "CreateComponentClass", VeltaNoRibbonItem.Sizes.Large, "Create class", Me, "CreateComponentClass")


        '--> Process functions
        If AreSelectedItemsConnectorPins() Then
            Dim ProcessSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Process functions")

            ProcessSection.GetorCreateRibbonItem(, True, "AssignToConnector", VeltaNoRibbonItem.Sizes.Large, "Assign to Connector", Me, "AssignToConnector")

        End If

        ' This check is True for an empty selection, so "Assign to terminal strip" also appears
        ' when nothing is selected.
        If AreSelectedItemsTerminals() Then
            Dim ConnectivityTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")


            Dim ConnectivitySection As VeltaNoRibbonTabSection = ConnectivityTab.GetOrCreateSection("Assign")
            ConnectivitySection.GetorCreateRibbonItem(, True, "AssignToTerminalStrip", VeltaNoRibbonItem.Sizes.Large, "Assign to terminal strip", Me, "AssignToTerminalStrip")
        End If

        ' The stack tools need at least two terminals on one common strip with none stacked. Group
        ' stacking is hidden for all-graphical selections because GroupStackTerminals reads only
        ' grid rows.
        If GetCommonParentTerminalStripFromSelectedTerminals() IsNot Nothing AndAlso AreSelectedTerminalsStacked() = False Then
            Dim ConnectivityTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")

            Dim ConnectivitySection As VeltaNoRibbonTabSection = ConnectivityTab.GetOrCreateSection("Stack")
            ConnectivitySection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "MergeTerminals", VeltaNoRibbonItem.Sizes.Large, "Stack selected terminals", Me, "MergeTerminals")
            If AreSelectedObjectsGraphicalEditorItems() = False Then ConnectivitySection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "StackTerminals", VeltaNoRibbonItem.Sizes.Large, "Group stack terminals", Me, "GroupStackTerminals")

        End If

        If AreSelectedTerminalsStacked() Then
            Dim ConnectivityTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")
            Dim ConnectivitySection As VeltaNoRibbonTabSection = ConnectivityTab.GetOrCreateSection("General")
            ConnectivitySection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "UnStackTerminals", VeltaNoRibbonItem.Sizes.Large, "Unstack terminals", Me, "UnstackTerminals")
        End If

        ' Selected terminal rows decide the General section: two or more add bridge, sort and
        ' resolve commands, while exactly one adds only resolve.
        Dim ReferenceDictionary As VeltaNoDictionary = GetSelectedTerminals()
        If ReferenceDictionary.Count > 1 Then
            Dim ConnectivityTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")
            Dim ConnectivitySection As VeltaNoRibbonTabSection = ConnectivityTab.GetOrCreateSection("General")

            ConnectivitySection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultipleMenuCallers, True, "BridgeJunctions", VeltaNoRibbonItem.Sizes.Large, "Bridge junctions with same wire number.", Me, "BridgeJunctionsWithSameNet", False)
            ConnectivitySection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultipleMenuCallers, True, "SortByWireNumber", VeltaNoRibbonItem.Sizes.Large, "Sort based on wire number.", Me, "cstSortTerminalsByWireNumber", False)


            Dim ReferenceTerminal As VeltaNoTerminal = TryCast(ReferenceDictionary.List(0), VeltaNoTerminal)

            ' Side-based sorting is offered only when the first terminal has a strip and a single
            ' junction; the button texts use that strip's side labels.
            If ReferenceTerminal IsNot Nothing AndAlso ReferenceTerminal.ParentTerminalStrip IsNot Nothing AndAlso ReferenceTerminal.Junctions.Count = 1 Then
                Dim SideAName As String = ReferenceTerminal.ParentTerminalStrip.GetSideALabel
                Dim SideBName As String = ReferenceTerminal.ParentTerminalStrip.GetSideBLabel

                Dim SideAItem As VeltaNoRibbonItem = ConnectivitySection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "SortExteriorElement", VeltaNoRibbonItem.Sizes.Large, "Sort based on " & SideAName & " elements", Me, "SortAccordingToSideAItems", False)
                Dim SideBItem As VeltaNoRibbonItem = ConnectivitySection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "SortInteriorElement", VeltaNoRibbonItem.Sizes.Large, "Sort based on " & SideBName & " elements", Me, "SortAccordingToSideBItems", False)
            End If

            ConnectivitySection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "ResolveConnectedTo", VeltaNoRibbonItem.Sizes.Large, "Resolve connectivity", Me, "ResolveConnectedToOnTerminals")



        ElseIf ReferenceDictionary.Count = 1 Then


            Dim ConnectivityTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")
            Dim ConnectivitySection As VeltaNoRibbonTabSection = ConnectivityTab.GetOrCreateSection("General")
            ConnectivitySection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "ResolveConnectedTo", VeltaNoRibbonItem.Sizes.Large, "Resolve connectivity", Me, "ResolveConnectedToOnTerminals")
        End If

        ' Selected junction rows also offer the resolve command; GetOrCreate returns the existing
        ' item if the terminal branch already added it.
        ReferenceDictionary = GetSelectedTerminalJunctions()
        If ReferenceDictionary.Count > 0 Then

            Dim ConnectivityTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")
            Dim ConnectivitySection As VeltaNoRibbonTabSection = ConnectivityTab.GetOrCreateSection("General")

            ConnectivitySection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "ResolveConnectedTo", VeltaNoRibbonItem.Sizes.Large, "Resolve connectivity", Me, "ResolveConnectedToOnTerminals")
        End If


        ' Freeze and thaw are offered when every selected item is a work object that displays the
        ' tag-frozen property, which also holds for an empty selection.
        If AreSelectedObjectsTagFreezable() = True Then
            Dim RenumberingTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")
            Dim RenumberingSection As VeltaNoRibbonTabSection = RenumberingTab.GetOrCreateSection("Freeze/Thaw tags")

            RenumberingSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "FreezeID", VeltaNoRibbonItem.Sizes.Large, "Freeze ID for selected elements", Me, "FreezeTasg", , , , , "Freeze ID")

            RenumberingSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "ThawID", VeltaNoRibbonItem.Sizes.Large, "Thaw ID for selected elements", Me, "ThawTags", , , , , "Thaw ID")

        End If

        If AreSelectedObjectsWiresOfTheSameCable() Then
            Dim ProcessSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Process functions")

            ProcessSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "DefineAsTwistedGroup", VeltaNoRibbonItem.Sizes.Large, "Define as twisted wire group.", Me, "TransferInTwistedGroup")

        End If


        If IsSelectedItemValueHolder() Then
            Dim ProcessSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("File functions")

            ProcessSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultipleMenuCallers, True, cstOpenFile, VeltaNoRibbonItem.Sizes.Large, "Open file", Me, cstOpenFile)

        End If

        Dim KeyBoardTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Keyboard shortcuts")
        Dim KeyBoardSection As VeltaNoRibbonTabSection = KeyBoardTab.GetOrCreateSection("Keyboard shortcuts")

        ' The shortcut-definition item is added on every build; its Status drives the dark overlay
        ' in Refresh.
        Dim DefineKeyBoardShortCut As VeltaNoRibbonItem = KeyBoardSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "KeyBoardShortcut", VeltaNoRibbonItem.Sizes.Large, "Define keyboard shortcut", Me, "DefineKeyBoardShortCut", False, True, , True, "Keyboard shortcut")


        Dim ReferenceConnector As VeltaNoConnector = GetSingleConnectorSelected()

        If ReferenceConnector IsNot Nothing Then
            Dim ProcessSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Process functions")

            ' The caller object is the connector itself, so "SwitchConnectorGender" is handled by
            ' the connector and not by ExecuteFunctionCall.
            ProcessSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultipleMenuCallers, True, "ConnectorGenderLarge", VeltaNoRibbonItem.Sizes.Large, "Switch connector gender (Plug <-> Jack)", ReferenceConnector, "SwitchConnectorGender", , , , , "Switch connector gender")
        End If

        Dim ReferenceDictionaryWorkObjects As VeltaNoDictionary = GetSelectedWorkObjectsToRenumber()
        If ReferenceDictionaryWorkObjects.Count > 0 Then
            Dim RenumberingTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")
            Dim RenumberingSection As VeltaNoRibbonTabSection = RenumberingTab.GetOrCreateSection("Selected Items renumbering process")

            Dim RenumberingItem As VeltaNoRibbonItem = RenumberingSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "SelectedComponentRenumbering", VeltaNoRibbonItem.Sizes.Large, "Renumber selected components", Me, "SelectedWorkObjectsRenumbering")

        End If

        ' Unassigning requires every selected item to be an assigned I/O with a description.
        If AreAssignedIOsSelected() = True Then
            Dim IoTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("I/O management")
            ' One large item per column keeps the I/O commands stacked in a single column.
            IoTab.MaxLargeItemsPerColumn = 1



            Dim UnassignedIOsFromDeviceSection As VeltaNoRibbonTabSection = IoTab.GetOrCreateSection("I/O management")

            UnassignedIOsFromDeviceSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "UnassignFromDevice", VeltaNoRibbonItem.Sizes.Large, "Unassign I/Os from device", Me, "UnassignIOsFromDevice")


        End If

        ' An I/O of the I/O list is given to a channel of the device the user picks.
        If GetSelectedUnassignedIOs().Count > 0 Then
            Dim IoTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("I/O management")
            IoTab.MaxLargeItemsPerColumn = 1
            IoTab.GetOrCreateSection("I/O management").GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleMenuCaller, True, "AssignIOsToPLCModule", VeltaNoRibbonItem.Sizes.Large, "Assign I/O to device", Me, "cstAssignExistingIOs")
        End If

        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' Workblocks are replaced by the work object they represent. The root of the first work object
    ''' found fixes the root for the whole set, even if that first object fails the class test.
    ''' </summary>
    Private Function GetSelectedWorkObjectsToRenumber() As VeltaNoDictionary
        Dim ReturnDictionary As New VeltaNoDictionary
        Dim RootWorkObject As VeltaNoWorkObject = Nothing


        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim TargetWorkObject As VeltaNoWorkObject = TryCast(Item.SourceVeltaNoObject, VeltaNoWorkObject)
            Dim ReferenceBLock As VeltaNoWorkBlock = TryCast(Item.SourceVeltaNoObject, VeltaNoWorkBlock)
            If ReferenceBLock IsNot Nothing Then
                TargetWorkObject = ReferenceBLock.RepresentedWorkObject
            End If

            If TargetWorkObject IsNot Nothing AndAlso RootWorkObject Is Nothing Then RootWorkObject = TargetWorkObject.RootWorkObject

            ' An object is kept only if it shares that root and its class is a subclass of "Work
            ' field classes". For example, with A under root R1, B under R2 and C under R1, the
            ' result is {A, C}.
            If TargetWorkObject IsNot Nothing AndAlso TargetWorkObject.RootWorkObject Is RootWorkObject AndAlso TargetWorkObject.Class IsNot Nothing AndAlso TargetWorkObject.Class.IsSubClassOf("Work field classes") Then
                ReturnDictionary.Add(TargetWorkObject)
            End If
        Next

        Return ReturnDictionary
    End Function

    ''' <summary>
    ''' Maps each selected item to a connector: a pin gives its parent, a connector gives itself, a
    ''' graphical pin gives its represented pin's parent, and a workblock gives the connector it
    ''' represents. Items that map to nothing are ignored.
    ''' </summary>
    Protected Function GetSingleConnectorSelected() As VeltaNoConnector
        Dim Connector As VeltaNoConnector = Nothing
        For Each ReferenceItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceConnectorPin As VeltaNoConnectorPin = TryCast(ReferenceItem.SourceVeltaNoObject, VeltaNoConnectorPin)
            Dim ReferenceGraphicalConnectorPin As VeltaNoGraphicalConnectorPin = TryCast(ReferenceItem.SourceVeltaNoObject, VeltaNoGraphicalConnectorPin)
            Dim ReferenceConnector As VeltaNoConnector = TryCast(ReferenceItem.SourceVeltaNoObject, VeltaNoConnector)
            Dim ReferenceBlock As VeltaNoWorkBlock = TryCast(ReferenceItem.SourceVeltaNoObject, VeltaNoWorkBlock)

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
                    ReferenceConnector = TryCast(ReferenceBlock.RepresentedWorkObject, VeltaNoConnector)
                Case Else
                    ReferenceConnector = Nothing
            End Select

            If ReferenceConnector IsNot Nothing Then
                Select Case True
                    Case Connector Is Nothing
                        Connector = ReferenceConnector
                    ' Two different connectors make the answer Nothing. For example, two pins of
                    ' connector X plus block X give X, while a pin of X and a pin of Y give
                    ' Nothing.
                    Case Connector IsNot ReferenceConnector
                        Return Nothing
                End Select
            End If
        Next

        Return Connector
    End Function

    Private Function IsSelectedItemValueHolder() As Boolean
        ' Exactly one selected item is required, and it must be a grid cell.
        If SelectedVeltaNoUIItems.Count <> 1 Then Return False

        Dim ReferenceGridCell As VeltaNoGridCell = TryCast(SelectedVeltaNoUIItems.InnerList(0), VeltaNoGridCell)

        If ReferenceGridCell Is Nothing OrElse ReferenceGridCell.SourceVeltaNoValueHolder Is Nothing Then Return False

        ' Only the setting type and the file's existence are checked here; the allowed-extension
        ' test happens only in OpenFileFromFileProperty, so the button can appear for a file that
        ' then is not opened.
        If ReferenceGridCell.SourceVeltaNoValueHolder.ValueType = VeltaNoSetting.Types.FileNameSelect AndAlso IO.File.Exists(ReferenceGridCell.SourceVeltaNoValueHolder.GetValue(ReferenceGridCell.ParentRow.SourceVeltaNoWorkObject)) Then
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' Harness branches are found through the net branches of selected connections; other
    ''' net-branch types are skipped.
    ''' </summary>
    Private Function GetSelectedHarnessBranchesFromConnection(Optional OnlyWithoutSleeving As Boolean = False) As VeltaNoDictionary
        Dim ReturnDictionary As New VeltaNoDictionary

        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceConnection As VeltaNoConnection = TryCast(Item.SourceVeltaNoObject, VeltaNoConnection)

            Select Case True
                Case ReferenceConnection IsNot Nothing
                    For Each NetBranch As VeltaNoNetBranch In ReferenceConnection.AssociatedNetBranches.List
                        Dim ReferencehBranch As VeltaNoHarnessBranch = TryCast(NetBranch, VeltaNoHarnessBranch)
                        Select Case True
                            Case ReferencehBranch Is Nothing
                                'Do nothing
                            Case ReferencehBranch.HasSleeving
                                ' With OnlyWithoutSleeving True, branches that already have
                                ' sleeving are left out.
                                If OnlyWithoutSleeving = False Then ReturnDictionary.Add(ReferencehBranch)
                            Case Else
                                ReturnDictionary.Add(ReferencehBranch)
                        End Select
                    Next
            End Select
        Next

        Return ReturnDictionary
    End Function
    Private Function AreSelectedObjectsWiresOfTheSameCable() As Boolean
        Dim SelectedWires As New VeltaNoDictionary
        Dim ReferenceCable As VeltaNoCable = Nothing

        ' At least two selected items are needed before any wire is examined.
        If SelectedVeltaNoUIItems.Count < 2 Then Return False
        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceWire As VeltaNoWire = TryCast(Item.SourceVeltaNoObject, VeltaNoWire)

            ' Directly selected wires with no parent cable are skipped. A wire from a second cable
            ' ends the check with False.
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

        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceConnection As VeltaNoConnection = TryCast(Item.SourceVeltaNoObject, VeltaNoConnection)

            If ReferenceConnection IsNot Nothing Then
                ' Wires reached through selected connections must match the same cable; here a
                ' wire without a cable also counts as a mismatch once a cable is known.
                For Each ReferenceWire As VeltaNoWire In ReferenceConnection.AssociatedWires(Nothing).List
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


        ' More than one wire, one shared cable, and a cable not already twisted are all required.
        ' For example, W1 and W2 of an untwisted cable C give True, while adding W3 of cable D
        ' gives False.
        If SelectedWires.Count > 1 AndAlso ReferenceCable IsNot Nothing AndAlso ReferenceCable.TwistedGroup = False Then
            Return True
        End If

        Return False
    End Function
    Protected Function GetSelectedTerminalJunctions() As VeltaNoDictionary
        Dim ReturnDictionary As New VeltaNoDictionary

        Try

            ' Only grid rows are examined, so junctions selected graphically are not returned.
            For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList

                Dim ReferenceRow As VeltaNoGridRow = TryCast(Item, VeltaNoGridRow)

                If ReferenceRow IsNot Nothing Then
                    Dim ReferenceJunction As VeltaNoTerminalJunction = TryCast(ReferenceRow.SourceVeltaNoObject, VeltaNoTerminalJunction)

                    If ReferenceJunction IsNot Nothing Then
                        ReturnDictionary.Add(ReferenceJunction)
                    End If
                End If
            Next

        Catch ex As Exception
            ' Any exception during the scan gives an empty result instead of a partial one.
            ReturnDictionary = New VeltaNoDictionary
        End Try

        Return ReturnDictionary
    End Function
    Protected Function GetSelectedTerminals() As VeltaNoDictionary

        Dim ReturnDictionary As New VeltaNoDictionary

        Try

            ' Terminals are taken from grid rows only, unlike AreSelectedItemsTerminals, which
            ' also accepts graphical junction items.
            For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList

                Dim ReferenceRow As VeltaNoGridRow = TryCast(Item, VeltaNoGridRow)

                If ReferenceRow IsNot Nothing Then
                    Dim ReferenceTerminal As VeltaNoTerminal = TryCast(ReferenceRow.SourceVeltaNoObject, VeltaNoTerminal)

                    If ReferenceTerminal IsNot Nothing Then
                        ReturnDictionary.Add(ReferenceTerminal)
                    End If
                End If
            Next

        Catch ex As Exception
            ReturnDictionary = New VeltaNoDictionary
        End Try

        Return ReturnDictionary
    End Function
    Protected Function GetSelectedTerminalStrip() As VeltaNoTerminalStrip


        Dim ReturnDictionary As VeltaNoTerminalStrip = Nothing

        Try

            ' A strip is returned only when exactly one item is selected and its object is a
            ' terminal strip.
            If SelectedVeltaNoUIItems.Count <> 1 Then Return Nothing

            Dim ReferenceItem As IVeltaNoUIItem = SelectedVeltaNoUIItems.InnerList(0)
            ReturnDictionary = TryCast(ReferenceItem.SourceVeltaNoObject, VeltaNoTerminalStrip)

        Catch ex As Exception
            ReturnDictionary = Nothing
        End Try

        Return ReturnDictionary
    End Function

    Private Function AreSelectedObjectsTagFreezable() As Boolean
        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceWorkObject As VeltaNoWorkObject = TryCast(Item.SourceVeltaNoObject, VeltaNoWorkObject)

            ' Every item must be a work object that displays the tag-frozen property; with no
            ' items the loop does not run and the answer is True.
            If ReferenceWorkObject Is Nothing OrElse ReferenceWorkObject.IsTagFrozenPropertyDisplayed = False Then
                Return False
            End If
        Next

        Return True
    End Function

    Protected Function GetCommonParentTerminalStripFromSelectedTerminals() As VeltaNoTerminalStrip
        Dim CommonTerminalStrip As VeltaNoTerminalStrip = Nothing
        Dim TerminalCount As Integer = 0

        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList

            Dim ReferenceRow As VeltaNoGridRow = TryCast(Item, VeltaNoGridRow)
            Dim ReferenceGraphicalItem As VeltaNoGraphicalEditorItem = TryCast(Item, VeltaNoGraphicalEditorItem)
            Dim ReferenceTerminal As VeltaNoTerminal = Nothing

            ' Rows and graphical junction items are resolved to terminals. Any other kind of item
            ' makes the answer Nothing, and rows that yield no terminal are skipped.
            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferenceTerminal = TryCast(ReferenceRow.SourceVeltaNoObject, VeltaNoTerminal)

                Case ReferenceGraphicalItem IsNot Nothing
                    Dim ReferenceItem As VeltaNoGraphicalTerminalJunction = TryCast(Item.SourceVeltaNoObject, VeltaNoGraphicalTerminalJunction)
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
                    ' A terminal on a different strip gives Nothing.
                    If ReferenceTerminal.ParentTerminalStrip IsNot CommonTerminalStrip Then Return Nothing
                End If
            End If
        Next

        ' At least two terminals are needed. For example, two rows on strip S plus an unrelated
        ' row give S, while a single terminal gives Nothing.
        If TerminalCount > 1 Then Return CommonTerminalStrip Else Return Nothing

    End Function

    Private Function AreSelectedItemsConnectorPins() As Boolean
        ' An empty selection is rejected here, unlike the terminal checks.
        If SelectedVeltaNoUIItems.Count = 0 Then Return False

        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceRow As VeltaNoGridRow = TryCast(Item, VeltaNoGridRow)
            Dim ReferenceGraphicalItem As VeltaNoGraphicalEditorItem = TryCast(Item, VeltaNoGraphicalEditorItem)
            Dim ReferenceConnectorPin As VeltaNoConnectorPin = Nothing

            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferenceConnectorPin = TryCast(ReferenceRow.SourceVeltaNoObject, VeltaNoConnectorPin)

                Case ReferenceGraphicalItem IsNot Nothing
                    Dim ReferenceItem As VeltaNoGraphicalConnectorPin = TryCast(Item.SourceVeltaNoObject, VeltaNoGraphicalConnectorPin)

                    If ReferenceItem IsNot Nothing AndAlso ReferenceItem.RepresentedPin IsNot Nothing Then

                        ReferenceConnectorPin = ReferenceItem.RepresentedPin
                    End If
                Case Else
                    Return False
            End Select


            ' Every item must resolve to a pin; one item that does not makes the answer False.
            If ReferenceConnectorPin Is Nothing Then Return False

        Next

        Return True
    End Function

    Private Function AreSelectedItemsTerminals() As Boolean
        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceRow As VeltaNoGridRow = TryCast(Item, VeltaNoGridRow)
            Dim ReferenceGraphicalItem As VeltaNoGraphicalEditorItem = TryCast(Item, VeltaNoGraphicalEditorItem)
            Dim ReferenceTerminal As VeltaNoTerminal = Nothing

            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferenceTerminal = TryCast(ReferenceRow.SourceVeltaNoObject, VeltaNoTerminal)

                Case ReferenceGraphicalItem IsNot Nothing
                    Dim ReferenceItem As VeltaNoGraphicalTerminalJunction = TryCast(Item.SourceVeltaNoObject, VeltaNoGraphicalTerminalJunction)
                    If ReferenceItem IsNot Nothing AndAlso ReferenceItem.RepresentedJunction IsNot Nothing Then
                        ReferenceTerminal = ReferenceItem.RepresentedJunction.ParentTerminal
                    End If
                Case Else
                    Return False
            End Select

            ' Every item must resolve to a terminal, but an empty selection gives True because the
            ' loop never runs.
            If ReferenceTerminal Is Nothing Then Return False
        Next

        Return True
    End Function

    Private Function AreSelectedTerminalsStacked() As Boolean
        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceRow As VeltaNoGridRow = TryCast(Item, VeltaNoGridRow)
            Dim ReferenceGraphicalItem As VeltaNoGraphicalEditorItem = TryCast(Item, VeltaNoGraphicalEditorItem)
            Dim ReferenceTerminal As VeltaNoTerminal = Nothing

            Select Case True
                Case ReferenceRow IsNot Nothing
                    ReferenceTerminal = TryCast(ReferenceRow.SourceVeltaNoObject, VeltaNoTerminal)

                Case ReferenceGraphicalItem IsNot Nothing
                    Dim ReferenceItem As VeltaNoGraphicalTerminalJunction = TryCast(Item.SourceVeltaNoObject, VeltaNoGraphicalTerminalJunction)
                    If ReferenceItem IsNot Nothing AndAlso ReferenceItem.RepresentedJunction IsNot Nothing Then
                        ReferenceTerminal = ReferenceItem.RepresentedJunction.ParentTerminal
                    End If
                Case Else
                    Return False
            End Select

            If ReferenceTerminal IsNot Nothing Then
                ' One terminal with more than one junction is enough for True. Scanning stops at
                ' the first item that is neither a row nor a graphical item, with False.
                If ReferenceTerminal.Junctions.Count > 1 Then Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Only the source objects are tested, so connection points selected in a grid or in a
    ''' graphical view are both counted.
    ''' </summary>
    Protected Function GetSelectedConnectionPoints() As VeltaNoDictionary

        Dim ReturnDictionary As New VeltaNoDictionary


        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceConnectionPoint As VeltaNoConnectionPoint = TryCast(Item.SourceVeltaNoObject, VeltaNoConnectionPoint)

            If ReferenceConnectionPoint IsNot Nothing Then
                ReturnDictionary.Add(ReferenceConnectionPoint)
            End If
        Next

        Return ReturnDictionary
    End Function
    ''' <summary>
    ''' For each selected graphical object, the Paste item is kept, but its caller list is replaced
    ''' with the active view alone, so Paste is handled by the view. Running it once per such item
    ''' gives the same end state as running it once.
    ''' </summary>
    Protected Sub RemovePasteIfNeeded(ByRef UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate)
        For IndexNumber As Integer = 0 To SelectedVeltaNoUIItems.Count - 1
            Dim ReferenceGraphicalObject As VeltaNoGraphicalObject = TryCast(SelectedVeltaNoUIItems(IndexNumber).SourceVeltaNoObject, VeltaNoGraphicalObject)
            If ReferenceGraphicalObject IsNot Nothing Then
                Dim ReferenceCell As VeltaNoGraphicalEditorItem = TryCast(SelectedVeltaNoUIItems(IndexNumber), VeltaNoGraphicalEditorItem)
                'We remove the paste command when a graphical object is selected in a view.
                Dim ReferenceRibbonItem As VeltaNoRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Paste")
                If ReferenceRibbonItem IsNot Nothing Then
                    ReferenceRibbonItem.CallerObjects.Clear()
                    ReferenceRibbonItem.AddCallerObject(ActiveView)

                End If
            End If
        Next
    End Sub

    Protected Sub SetUndoRedoStatuses(RibbonTemplate As VeltaNoMenuAndRibbonTemplate)
        Dim UndoRibbonItem As VeltaNoRibbonItem = RibbonTemplate.GetRibbonItemByFunctionCall("Undo")

        Dim UndoStackCount As Integer = VeltaNoGlobalStuff.Session.UndoStackCount

        ' The loop runs twice with the same body. The first pass sets Undo from the undo count,
        ' then the item and count switch to Redo for the second pass. For example, undo count 3
        ' and redo count 0 leave Undo enabled and Redo disabled.
        For iValue = 0 To 1
            If UndoRibbonItem IsNot Nothing Then
                If UndoStackCount = 0 Then
                    UndoRibbonItem.Enabled = False
                Else
                    UndoRibbonItem.Enabled = True
                End If
            End If

            UndoRibbonItem = RibbonTemplate.GetRibbonItemByFunctionCall("Redo")
            UndoStackCount = VeltaNoGlobalStuff.Session.RedoStackCount
        Next
    End Sub
#End Region

    Public Overridable Function InitialiseUserFunctionCall(FunctionCall As String, Optional SuspendRefresh As Boolean = False) As Boolean Implements IVeltaNoUI.InitialiseUserFunctionCall, IVeltaNoMenuCaller.InitialiseUserFunctionCall
        ' Both shared flags are cleared before the session decides, so a pending view activation
        ' never blocks Shift and Ctrl multi-selection during a command.
        ViewBeingActivated = False
        VeltaNoGridRowExecutedQuery.UpdatingRows = False
        ' The session's answer is returned unchanged; callers that test it skip the command when
        ' it is False.
        Return VeltaNoSession.SharedInitialiseFunctionCall(FunctionCall, SuspendRefresh)
    End Function

    Public Overridable Sub CloseUserFunctionCall(FunctionCall As String, Optional ForceRefresh As Boolean = False) Implements IVeltaNoMenuCaller.CloseUserFunctionCall, IVeltaNoUI.CloseUserFunctionCall
        ' The user-action flag and the shared view-activation flag are cleared before the session
        ' closes the call, so the form returns to idle even if the session close fails.
        UserActionInProcess = False
        ViewBeingActivated = False
        VeltaNoSession.SharedCloseFunctionCall(FunctionCall, ForceRefresh)
    End Sub

#Region "User selection related calls (Doesn't apply)"
#Region "Item selection"
    ''' <summary>
    ''' The undo and redo click flags are reset even for a Nothing item, which is then ignored.
    ''' </summary>
    Public Overridable Sub AddToSelectedItems(Item As IVeltaNoUIItem, Optional SkipSetRibbon As Boolean = False, Optional DontClearSelection As Boolean = False, Optional FromMultiSelection As Boolean = False) Implements IVeltaNoUI.AddToSelectedItems

        'We reset item clicked related variables.
        VeltaNoGlobalStuff.Session.ResetUndoAndRedoClickedFlags()


        If Item Is Nothing Then Exit Sub


        'We display current view before adding the item to the colleciton
        Dim CurrentView As IVeltaNoView = Nothing
        If SelectedVeltaNoUIItems.Count > 0 Then
            Try
                CurrentView = SelectedVeltaNoUIItems(0).GetView
            Catch ex2 As Exception
                CurrentView = ActiveView
            End Try
        End If

        Dim ShiftKeyDown As Boolean = My.Computer.Keyboard.ShiftKeyDown
        Dim CtrlKeyDown As Boolean = My.Computer.Keyboard.CtrlKeyDown


        ' Shift or Ctrl turns a replacing click into an additive one, except while a view is being
        ' activated; an explicit DontClearSelection from the caller always wins.
        If DontClearSelection = False Then
            If (ShiftKeyDown Or CtrlKeyDown) AndAlso ViewBeingActivated = False Then DontClearSelection = True
        End If

        ' A True second argument keeps the existing items; FromMultiSelection forces that too, so
        ' programmatic batch selection never clears what came before.
        SelectedVeltaNoUIItems.Add(Item, DontClearSelection Or FromMultiSelection)

        ' The Shift range fill runs after the new item is in the list, so the new item bounds the
        ' range together with the earlier selection.
        MultiSelectBasedOnShiftKeyPressed(ShiftKeyDown)

        ' Sorting runs after the fill, so rows added by the fill are ordered as well.
        SortSelectedItemsBasedOnRowPositions(ShiftKeyDown)


        ' The view is recomputed from the first item after the add; if that item cannot report its
        ' view, the active view is used.
        Try
            CurrentView = SelectedVeltaNoUIItems(0).GetView

        Catch ex2 As Exception
            CurrentView = ActiveView
        End Try

        If SkipSetRibbon = False Then VeltaNoGlobalStuff.Session.InvalidateAllOpenedUIViews()

        ' The fallback item and, when highlighting is on, the option highlight map are refreshed
        ' on every selection change.
        SetAlternativeSelectedItem(Item)
        If OptionsHighlighted Then SetHighlightPerOption()

        ' SkipSetRibbon also skips the status bar, active view and ribbon updates, for callers
        ' that batch many selections.
        If SkipSetRibbon = False Then SetUIAfterMultiSelect(Item, CurrentView)
    End Sub

    Private Sub MultiSelectBasedOnShiftKeyPressed(ShiftKeyDown As Boolean)
        If ShiftKeyDown = False Then Exit Sub


        ' A range needs at least two selected items.
        If SelectedVeltaNoUIItems.Count < 2 Then Exit Sub

        If SelectedVeltaNoUIItems.Count = 0 Then Exit Sub

        Dim ReferenceCell As VeltaNoGridCell = TryCast(SelectedVeltaNoUIItems.InnerList(0), VeltaNoGridCell)
        Dim ReferenceRow As VeltaNoGridRow = TryCast(SelectedVeltaNoUIItems.InnerList(0), VeltaNoGridRow)

        ' The kind of the first selected item decides between a cell range and a row range.
        Select Case True
            Case ReferenceCell IsNot Nothing
                MultiSelectCellsUsingSHIFT(ReferenceCell)

            Case ReferenceRow IsNot Nothing
                MultiSelectRowsUsingSHIFT()

        End Select
    End Sub

    Private Sub MultiSelectRowsUsingSHIFT()
        Try
            Dim ReferenceParentQuery As VeltaNoGridRowExecutedQuery = Nothing

            ' Every selected item must be a row of the same executed query; otherwise no rows are
            ' added.
            For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                Dim ReferenceRow As VeltaNoGridRow = TryCast(Item, VeltaNoGridRow)

                If ReferenceRow Is Nothing Then Exit Sub

                If ReferenceParentQuery Is Nothing Then
                    ReferenceParentQuery = ReferenceRow.ParentQuery
                Else
                    If ReferenceRow.ParentQuery Is ReferenceParentQuery = False Then Exit Sub
                End If
            Next

            ' Top is a vertical pixel position, so the smallest and largest Top bound the range.
            Dim FirstTopY = -1
            Dim LastTopY As Integer = -1

            For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                Dim ReferenceGridrow As VeltaNoGridRow = TryCast(Item, VeltaNoGridRow)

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

            ' Unselected rows strictly between the bounds are added. For example, with rows at Top
            ' 0, 20, 40, 60 and 80 and the rows at 20 and 80 selected, the rows at 40 and 60 are
            ' added.
            For Each ReferenceInwardRow As VeltaNoGridRow In ReferenceParentQuery.Rows
                If ReferenceInwardRow.Selected = False Then
                    If ReferenceInwardRow.Top > FirstTopY And ReferenceInwardRow.Top < LastTopY Then
                        SelectedVeltaNoUIItems.Add(ReferenceInwardRow, True)
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub MultiSelectCellsUsingSHIFT(SelectedCell As VeltaNoGridCell)
        Try
            ' Cells without a parent row, query or column are ignored; exceptions in the range
            ' logic are swallowed so a failed fill never stops the selection.
            If SelectedCell Is Nothing OrElse SelectedCell.ParentRow Is Nothing OrElse SelectedCell.ParentRow.ParentQuery Is Nothing Then Exit Sub
            If SelectedCell.Column Is Nothing Then Exit Sub
            'First we compare cells to validate the ability to iterate through cells right away.


            Select Case True
                Case SelectedCell.ParentRow.ParentQuery.RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow
                    MultiSelectCellsUsingShiftForGridRowMode(SelectedCell)
                Case Else
                    MultiSelectCellsUsingShiftForTreeViewMode(SelectedCell)

            End Select

        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Extends a cell selection down one column, so every selected cell must share
    ''' SelectedCell's column. The walk starts at the cell after the uppermost selected cell and
    ''' stops at the next cell that is already selected. For example, with cells 2 and 6
    ''' selected, whichever is listed first, cells 3, 4 and 5 are added.
    ''' </summary>
    Private Sub MultiSelectCellsUsingShiftForGridRowMode(SelectedCell As VeltaNoGridCell)
        Try

            If SelectedCell.Column Is Nothing Then Exit Sub
            'First we compare cells to validate the ability to iterate through cells right away.
            For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                Dim ReferenceCell As VeltaNoGridCell = TryCast(Item, VeltaNoGridCell)

                If ReferenceCell Is Nothing Then
                    Exit Sub
                Else
                    If ReferenceCell Is SelectedCell = False Then
                        If ReferenceCell.Column Is SelectedCell.Column = False Then Exit Sub
                    End If
                End If
            Next

            ' The walk starts after the uppermost selected cell; the first loop already made sure
            ' every item is a cell, so the CType in the next loop cannot fail on type.
            Dim StartingCellIndex As Integer = SelectedCell.Column.Cells.IndexOf(SelectedCell)
            For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                StartingCellIndex = Math.Min(StartingCellIndex, SelectedCell.Column.Cells.IndexOf(CType(Item, VeltaNoGridCell)))
            Next

            ' The walk stops at the first cell already selected, so only the gap below the
            ' uppermost selection is filled.
            For Counter = StartingCellIndex + 1 To SelectedCell.Column.Cells.Count - 1 Step 1
                Dim ReferenceCell As VeltaNoGridCell = SelectedCell.Column.Cells.Item(Counter)
                If ReferenceCell.Selected = True Then Exit Sub
                SelectedVeltaNoUIItems.Add(ReferenceCell, True)
            Next


        Catch ex As Exception

        End Try
    End Sub

    Private Sub MultiSelectCellsUsingShiftForTreeViewMode(SelectedCell As VeltaNoGridCell)

    End Sub


    Private Sub SortSelectedItemsBasedOnRowPositions(ShiftKeyDown As Boolean)
        ' Sorting only applies to two or more items, and all of them must be grid rows.
        If SelectedVeltaNoUIItems.Count < 2 Then Exit Sub

        Dim ReferenceRow As VeltaNoGridRow = Nothing

        For Each ReferenceItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList

            ReferenceRow = TryCast(ReferenceItem, VeltaNoGridRow)

            If ReferenceRow Is Nothing Then Exit Sub
        Next

        ' Without Shift, sorting is skipped when the last row's query has no source query or that
        ' query asks to skip selected-row sorting; with Shift it always runs.
        If ShiftKeyDown = False AndAlso (ReferenceRow.ParentQuery.SourceQuery Is Nothing OrElse ReferenceRow.ParentQuery.SourceQuery.SkipSelectedRowSorting = True) Then Exit Sub

        Dim HighestRowtop As Integer = -1
        Dim LowestRowTop As Integer = -1

        For Each ReferenceItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            ReferenceRow = TryCast(ReferenceItem, VeltaNoGridRow)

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


        ' Rows are keyed by Top, and rows at an already-seen Top are dropped. For example, rows at
        ' Top 60, 20 and 40 become 20, 40, 60.
        Dim ReferenceSortedList As New SortedList(Of Integer, IVeltaNoUIItem)

        For Each ReferenceItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            ReferenceRow = TryCast(ReferenceItem, VeltaNoGridRow)

            If ReferenceSortedList.ContainsKey(ReferenceRow.Top) = False Then ReferenceSortedList.Add(ReferenceRow.Top, ReferenceRow)
        Next

        ' The selection is cleared and re-added in sorted order; each Add passes True so it does
        ' not clear the rows already re-added.
        SelectedVeltaNoUIItems.Clear()
        For Each ReferenceSortedItem In ReferenceSortedList
            SelectedVeltaNoUIItems.Add(ReferenceSortedItem.Value, True)
        Next
    End Sub
    ''' <summary>
    ''' An item is incompatible when its object lies on the hierarchical path of a selected object,
    ''' or a selected object lies on its path; in other words, when one is the ancestor of the
    ''' other.
    ''' </summary>
    Private Function IsObjectSelectionCompatibleWithSelectedObjects(Item As IVeltaNoUIItem) As Boolean
        Dim SourceDictionary As VeltaNoDictionary = Item.SourceVeltaNoObject.HierarchicalPathByObjects()

        For Each Selecteditem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim TargetDictionary As VeltaNoDictionary = Selecteditem.SourceVeltaNoObject.HierarchicalPathByObjects()

            If TargetDictionary.ContainsKey(Item.SourceVeltaNoObject.ID) Or SourceDictionary.ContainsKey(Selecteditem.SourceVeltaNoObject.ID) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Order matters here: the status bar records the item, the active view is set, and only then
    ''' is the ribbon rebuilt, since the ribbon reads ActiveView.
    ''' </summary>
    Public Sub SetUIAfterMultiSelect(Item As IVeltaNoUIItem, CurrentView As IVeltaNoView) Implements IVeltaNoUI.SetUIAfterMultiSelect

        Statusbar.LastSelectedItem = Item
        SetActiveView(CurrentView)
        SetRibbon()
        InvalidateViews()

    End Sub
    ''' <summary>
    ''' The argument is not consulted. The fallback becomes MainView's root row when its object is
    ''' valid, otherwise Nothing; without a MainView the stored value is left as it was.
    ''' </summary>
    Protected Overridable Sub SetAlternativeSelectedItem(CurrentlySelectedItem As IVeltaNoUIItem)
        Try
            If MainView IsNot Nothing Then
                If MainView.TreeView.RootRow.SourceVeltaNoObject.IsValid = True Then
                    AlternativeSelectedItem = MainView.TreeView.RootRow
                Else
                    AlternativeSelectedItem = Nothing
                End If
            End If
        Catch ex As Exception
            AlternativeSelectedItem = Nothing
        End Try
    End Sub

    Public Sub RemoveFromSelectedItems(SourceObject As VeltaNoObject, Optional FromMultiSelect As Boolean = False) Implements IVeltaNoUI.RemoveFromSelectedItems
        Try

            ' Walking backwards lets items be removed without shifting indices not yet visited.
            For i = _SelectedVeltaNoIUItems.Count - 1 To 0 Step -1
                Dim ReferenceItem As IVeltaNoUIItem = _SelectedVeltaNoIUItems(i)
                ' Items whose source object is Nothing are removed as well.
                If ReferenceItem.SourceVeltaNoObject Is SourceObject OrElse ReferenceItem.SourceVeltaNoObject Is Nothing Then
                    _SelectedVeltaNoIUItems.Remove(ReferenceItem)

                    Dim ReferenceGraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(ReferenceItem, VeltaNoGraphicalEditorItem)

                    If ReferenceGraphicalEditorItem IsNot Nothing Then
                        ' Graphical editor items are also removed from their editor, so no visual
                        ' selection is left behind.
                        ReferenceGraphicalEditorItem.Remove()
                    End If

                End If
            Next

            ' An emptied selection is refilled with the fallback through AddToSelectedItems, which
            ' rebuilds the views and ribbon itself.
            If _SelectedVeltaNoIUItems.Count = 0 Then AddToSelectedItems(AlternativeSelectedItem)

        Catch ex As Exception

        End Try

        ' Multi-select removal and suspended refresh skip the ribbon rebuild, leaving the caller
        ' to rebuild it once at the end.
        If FromMultiSelect = False AndAlso VeltaNoGlobalStuff.Session.SuspendRefresh = False Then
            SetRibbon()
        End If
    End Sub
#End Region
#End Region

#Region "Session call"


    Public Sub SetRibbon() Implements IVeltaNoUI.SetRibbon


        Dim ReferenceRibbonTemplet As VeltaNoMenuAndRibbonTemplate = Nothing
        Try
            ' The template variable is set only when GetRibbonTemplate returns. If the build
            ' throws, the variable stays Nothing and no retry happens; if only the display step
            ' throws, the display step is tried once more.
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

    Public Overrides Sub Refresh() Implements IVeltaNoUI.Refresh

        ' Repaints are skipped while a background threading process runs, which also leaves the
        ' selection and overlay as they are.
        If VeltaNoThreadingProcess.ThreadingInProcess Then Exit Sub

        ' Invalid selections are pruned before the base repaint, so nothing paints a deleted
        ' object.
        RefreshSelectedObjects()


        MyBase.Refresh()

        If DarkScreen IsNot Nothing AndAlso FormRibbon IsNot Nothing AndAlso FormRibbon.RibbonTemplate IsNot Nothing Then
            Dim ReferenceRibbonItem As VeltaNoRibbonItem = FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("DefineKeyBoardShortCut")

            ' The overlay covers everything below the ribbon while the shortcut-definition item is
            ' Selected, and it is hidden otherwise.
            If ReferenceRibbonItem IsNot Nothing AndAlso ReferenceRibbonItem.Status = VeltaNoRibbonItem.Statuses.Selected Then
                DarkScreen.Visible = True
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


    Public Function ShowMessage(MessageText As String, Buttons As MessageBoxButtons, Icon As MessageBoxIcon) As DialogResult Implements IVeltaNoUI.ShowMessage
        Dim ReferenceMessageBox As New VeltaNoMessageBox(MessageText, Buttons, Icon)
        ReferenceMessageBox.ShowDialog()

        Dim ResponseString As String = ReferenceMessageBox.Response


        ' Responses are trimmed and compared in upper case, so "cancel " maps to Cancel. Anything
        ' other than CANCEL, YES or NO, including "OK", maps to OK.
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

    Public Function ShowMessage(Message As VeltaNoMessage) As String Implements IVeltaNoUI.ShowMessage
        Dim ReturnString As String = ""
        ' Once the user answers "Got it!", the message is marked and later calls return an empty
        ' string without showing it.
        If Message.GotItClicked = False Then
            Dim ReferenceMessageBox As New VeltaNoMessageBox(Message)
            ReferenceMessageBox.ShowDialog()

            ReturnString = ReferenceMessageBox.Response
            ReferenceMessageBox.Close()
            If ReturnString = "Got it!" Then Message.GotItClicked = True
        End If

        Return ReturnString
    End Function

    Public Function ShowMessage(MessageText As String, TutorialID As String) As String Implements IVeltaNoUI.ShowMessage
        Dim ReturnString As String = ""


        Dim ReferenceMessageBox As New VeltaNoMessageBox(MessageText, TutorialID)
        ReferenceMessageBox.ShowDialog()

        ReturnString = ReferenceMessageBox.Response
        ReferenceMessageBox.Close()


        Return ReturnString
    End Function

    Public Function ShowMessage(MessageText As String, Buttons As List(Of String), Icon As MessageBoxIcon) As String Implements IVeltaNoUI.ShowMessage
        Dim ReturnString As String = ""

        Dim ReferenceMessageBox As New VeltaNoMessageBox(MessageText, Buttons, Icon)
        ReferenceMessageBox.ShowDialog()

        ReturnString = ReferenceMessageBox.Response
        ReferenceMessageBox.Close()


        Return ReturnString
    End Function

    ''' <summary>
    ''' Box used to capture a shortcut for a ribbon item; the keys pressed in the box are read
    ''' before it is closed.
    ''' </summary>
    Public Function ShowMessage(RibbonItem As VeltaNoRibbonItem) As DialogResult Implements IVeltaNoUI.ShowMessage
        Dim ReferenceMessageBox As New VeltaNoMessageBox(RibbonItem)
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


        ' Any response other than CANCEL, YES or NO stores the captured keys as the shortcut for
        ' the item's function call; the three named responses store nothing.
        SetKeyBoardShortCutForFunctionCall(RibbonItem.FunctionCall, KeyBoardShortCuts)


        Return DialogResult.OK
    End Function

    Public Function ShowMessage(GraphicalObject As VeltaNoGraphicalObject, ReferencedUI As IVeltaNoUI) As DialogResult Implements IVeltaNoUI.ShowMessage
        ' Objects without a catalogue ID property, or with a blank ID, are rejected with Cancel
        ' before any box is shown.
        If GraphicalObject Is Nothing OrElse GraphicalObject.CatalogueIDProperty Is Nothing Then Return DialogResult.Cancel
        Dim CatalogueID As String = GraphicalObject.CatalogueIDProperty.GetValue(GraphicalObject).Trim

        If CatalogueID = "" Then Return DialogResult.Cancel

        Dim ReferenceMessageBox As New VeltaNoMessageBox(GraphicalObject, ReferencedUI)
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


        ' The shortcut is stored under "SelectLibraryThumbnail:" plus the catalogue ID, which is
        ' the same key GetShortCutLabelForGraphicalObject reads back.
        SetKeyBoardShortCutForFunctionCall("SelectLibraryThumbnail:" & CatalogueID, KeyBoardShortCuts)


        Return DialogResult.OK

    End Function
    ''' <summary>
    ''' Gives Nothing when the dialog is not closed with OK. Empty answers are not allowed by the
    ''' dialog, and the Buttons and Icon arguments are not applied to it.
    ''' </summary>
    Public Function GetUserInput_OLD(MessageText As String, DefaultResponse As String, Buttons As MessageBoxButtons, Optional Icon As MessageBoxIcon = MessageBoxIcon.None) As String
        Dim UserInputReturnValue As String = Nothing
        Dim FrmUserInput As New InputDialogLibrary.frmUserInput


        FrmUserInput.lblQuestion.Text = MessageText
        FrmUserInput.Text = "VeltaNo Electrical"
        FrmUserInput.AllowEmptyString = False
        FrmUserInput.txtStringInput.Text = DefaultResponse

        If FrmUserInput.ShowDialog() = DialogResult.OK Then
            UserInputReturnValue = FrmUserInput.TextValue
        End If


        Return UserInputReturnValue
    End Function
    Private Function GetUserInput(MessageText As String, DefaultResponse As String, Buttons As MessageBoxButtons, Icon As MessageBoxIcon) As String Implements IVeltaNoUI.GetUserInput
        Return GetUserInput_OLD(MessageText, DefaultResponse, Buttons, Icon)
    End Function

    ''' <summary>
    ''' A blank prompt is replaced with a default, and a preset path is used only if that folder
    ''' exists. Cancel gives an empty string, and the dialog is disposed before returning.
    ''' </summary>
    Public Function BrowseForFolder(Optional SelectedPath As String = "", Optional Prompt As String = "", Optional AllowCreate As Boolean = True) As String Implements IVeltaNoUI.BrowseForFolder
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

    Public Function ShowExplorer(RootObject As VeltaNoObject, Optional ViewSetup As VeltaNoInterfaces.VeltaNoViewSetups = VeltaNoInterfaces.VeltaNoViewSetups.[Default], Optional TreeViewSetup As VeltaNoInterfaces.TreeViewSetups = VeltaNoInterfaces.TreeViewSetups.SelectedItemAndChildren, Optional EditProperty As String = "", Optional DefaultQuery As VeltaNoExplorerQuery = Nothing, Optional ModalView As Boolean = True, Optional ActiveTab As String = "", Optional DefaultSelectAll As Boolean = False, Optional AllowPropertySelection As Boolean = False, Optional ByRef CancelClicked As Boolean = False, Optional CancelSelectOnDoubleClick As Boolean = False) As List(Of VeltaNoObject) Implements IVeltaNoUI.ShowExplorer
        Dim ReferenceForm As VeltaNoExplorerForm
        Dim ReturnList As New List(Of VeltaNoObject)

        ' The caller's refresh suspension is saved so it can be restored after the modal dialog.
        Dim ReferenceSuspendRefresh As Boolean = VeltaNoGlobalStuff.Session.SuspendRefresh


        ReferenceForm = New VeltaNoExplorerForm(RootObject, ViewSetup, TreeViewSetup, EditProperty, DefaultQuery, ActiveTab, DefaultSelectAll, ModalView)


        If ModalView = True Then
            ' Refresh is enabled while the modal explorer is open, so it paints normally even when
            ' its caller had suspended refresh.
            VeltaNoGlobalStuff.Session.SuspendRefresh = False
            ReferenceForm.CancelSelectOnDoubleClick = CancelSelectOnDoubleClick
            ReferenceForm.ShowDialog()
            If ReferenceForm.SelectionCancelled = False Then
                ReturnList = ReferenceForm.GetSelectedVeltaNoObjects()
            Else
                ' Cancel gives Nothing, not an empty list, and sets the ByRef CancelClicked to
                ' True.
                ReturnList = Nothing
                CancelClicked = True
            End If


            If ReturnList IsNot Nothing AndAlso ReturnList.Count > 0 Then
                If AllowPropertySelection Then

                Else
                    ' When value holders were picked and property selection is not allowed, their
                    ' parent objects are returned instead.
                    If TypeOf (ReturnList(0)) Is IVeltaNoValueHolder Then
                        ReturnList = ReferenceForm.GetParentOfSelectedValueHolders
                    End If
                End If
            End If

            ReferenceForm.Close()

            VeltaNoGlobalStuff.Session.SuspendRefresh = ReferenceSuspendRefresh
        Else
            ' A non-modal explorer is shown and the empty list is returned at once, so the result
            ' carries no selection.
            ReferenceForm.Show()
        End If

        Return ReturnList
    End Function

    Public Function ShowPLCBlockPerModulesSelector() As VeltaNoPLCModule.BlocksPerModule Implements IVeltaNoUI.ShowPLCBlockPerModulesSelector
        Dim ReturnValue As VeltaNoPLCModule.BlocksPerModule = VeltaNoPLCModule.BlocksPerModule.None
        Dim ReferenceSelector As New VeltaNoPLCBlocksPerModuleSelector

        ReferenceSelector.ShowDialog()

        ' Cancel gives None, otherwise the chosen blocks-per-module value is returned; the
        ' selector is closed in both cases.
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
    Public Sub RefreshSelectedObjects() Implements IVeltaNoUI.RefreshSelectedObjects


        ' Walks backwards so removing an item does not skip the one after it. Items whose object
        ' refreshes to Nothing, or whose source is Nothing, are dropped.
        For IndexNumber As Integer = _SelectedVeltaNoIUItems.Count - 1 To 0 Step -1
            Dim ReferenceUIItem As IVeltaNoUIItem = _SelectedVeltaNoIUItems.Item(IndexNumber)

            If ReferenceUIItem.SourceVeltaNoObject IsNot Nothing Then
                Dim RefreshedVeltaNoObject As VeltaNoObject = ReferenceUIItem.SourceVeltaNoObject.RefreshObject

                If RefreshedVeltaNoObject Is Nothing Then
                    'If refresh returns nothing, it means that the selected object is no longer valid
                    SelectedVeltaNoUIItems.Remove(ReferenceUIItem)

                End If
            Else
                SelectedVeltaNoUIItems.Remove(ReferenceUIItem)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Function used to ensure an object is selected in UI through process and interventions
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EnsureAnObjectIsSelected() Implements IVeltaNoUI.EnsureAnObjectIsSelected
        ' Relies on AlternativeSelectedItem, so an empty selection is refilled with the main
        ' view's root row when that row is valid.
        If SelectedVeltaNoUIItems.Count = 0 Then
            AddToSelectedItems(AlternativeSelectedItem)
        End If
    End Sub
    Public Sub SetShowGridRibbonItemStatus(ShouldInitialseGridDisplay As Boolean) Implements IVeltaNoUI.SetShowGridRibbonItemStatus
        ' With initialisation requested, both grid items take their state from the session
        ' default: main grid only, sub-grid only, or neither. Both ribbon items are dereferenced
        ' unchecked here, so they must already be assigned.
        If ShouldInitialseGridDisplay = True Then

            Select Case VeltaNoGlobalStuff.Session.DefaultGridDisplay
                Case VeltaNoSession.GridDisplayStatuses.MainGridOnly
                    GraphicalDisplayShowOrHideGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Selected
                    GraphicalDisplayShowOrHideSubGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Unselected
                Case VeltaNoSession.GridDisplayStatuses.SubGridOlny
                    GraphicalDisplayShowOrHideGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Unselected
                    GraphicalDisplayShowOrHideSubGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Selected
                Case VeltaNoSession.GridDisplayStatuses.None
                    GraphicalDisplayShowOrHideGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Unselected
                    GraphicalDisplayShowOrHideSubGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Unselected
            End Select
        End If

        ' ShowGrid reads the same item's Status, so this step writes back the value the item
        ' already has.
        Select Case ShowGrid
            Case True

                GraphicalDisplayShowOrHideGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Selected
            Case Else
                GraphicalDisplayShowOrHideGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Unselected
        End Select
    End Sub
    Public Overridable Sub SetActiveView(CurrentView As IVeltaNoView) Implements IVeltaNoUI.SetActiveView
        ' The raw view is stored; the ActiveView getter may still swap in MainView when that view
        ' has no parent UI.
        _ActiveView = CurrentView
    End Sub
    ''' <summary>
    ''' Compares by reference, so two UI items showing the same object both count.
    ''' </summary>
    Public Function IsObjectSelected(CurrentObject As VeltaNoObject) As Boolean
        For Each ReferenceItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            If ReferenceItem.SourceVeltaNoObject Is CurrentObject Then
                Return True
            End If
        Next

        Return False
    End Function


#Region "Icons Related"
    Private Shared _StandardUIIcons As New Dictionary(Of String, Image)
    Private Shared _DarkModeUIIcons As New Dictionary(Of String, Image)
    Private Sub LoadUIIcons()
        ' The check reads whichever set the current mode selects; both sets are filled together,
        ' so either one being non-empty means the resources were loaded.
        If UIIcons.Count > 0 Then Exit Sub


        'Before proceeding, let's scan all resources to adjust icon file names
        Dim resourceSet As System.Resources.ResourceSet = My.Resources.ResourceManager.GetResourceSet(System.Globalization.CultureInfo.CurrentCulture, True, True)

        For Each entry As System.Collections.DictionaryEntry In resourceSet.OfType(Of Object)()
            'We first extract the image
            Dim ReferenceImage As Image = TryCast(entry.Value, Image)

            ' Non-image resources are skipped; each image is stored under its resource name.
            If ReferenceImage Is Nothing Then Continue For

            Dim ReferenceKey As String = TryCast(entry.Key, String)

            If ReferenceKey IsNot Nothing Then
                _StandardUIIcons.Add(ReferenceKey, ReferenceImage)
            End If
        Next

        ' The dark set is built only after the standard set is complete, because it is derived
        ' from it.
        InitialiseDarkModeIcons()
    End Sub
#End Region

#Region "Function related to form control"

    ''' <summary>
    ''' Shadows Form.Close so the interface can require Close; the base close does the work.
    ''' </summary>
    Public Overridable Shadows Sub Close() Implements IVeltaNoUI.Close
        MyBase.Close()
    End Sub

    Public Overridable Sub SetToIdle(Optional SelectActiveTab As Boolean = True, Optional CloseGraphicalEditorUserFunctionCallRequired As Boolean = True) Implements IVeltaNoUI.SetToIdle
        ' Going idle clears the status-bar idle text and the held keys, clears each opened work
        ' object's terminal strip being laid out, and clears the active UI's navigation source. It
        ' then sets SuspendRefresh to False even if the caller had it set.
        Statusbar.LastIdleFunction = ""
        PressedKeys.Clear()

        For Each ReferenceWorkObject As VeltaNoWorkObject In VeltaNoGlobalStuff.Session.OpenedWorkObjects(Nothing).List
            ReferenceWorkObject.TerminalStripBeingLayedOut = Nothing
        Next

        ' The navigation source is cleared on the session's active UI, which may be a different
        ' form from this one.
        VeltaNoGlobalStuff.Session.ActiveUI.SourceNavigationObject = Nothing


        VeltaNoGlobalStuff.Session.SuspendRefresh = False
    End Sub
    Public Overridable Sub SelectLastCreatedObject() Implements IVeltaNoUI.SelectLastCreatedObject

    End Sub
    Public Overridable Sub ResetIdleFunctions() Implements IVeltaNoUI.ResetIdleFunctions
        FormRibbon.ResetIdleFunctions()
    End Sub

#End Region


    Public Sub InvalidateStatusBar() Implements IVeltaNoUI.InvalidateStatusBar
        Statusbar.Invalidate()
    End Sub

    Public Sub SetLastMouseCoordinate(CurrentMouseCoordinates As Point) Implements IVeltaNoUI.SetLastMouseCoordinate
        Statusbar.LastAdjustedMousePosition = CurrentMouseCoordinates
    End Sub
    Public Sub SetLastZoomRatio(ZoomRatio As Single) Implements IVeltaNoUI.SetLastZoomRatio
        Statusbar.LastZoomRatio = ZoomRatio
    End Sub
    Public Sub SetLastIdleFunction(FunctionCall As String) Implements IVeltaNoUI.SetLastIdleFunction
        Statusbar.LastIdleFunction = FunctionCall
    End Sub

#End Region

#Region "Common Dialogue Ribbon items related"


#Region "Get UserInput/Browse File folder"

    Public Function GetUserInput(RootObject As VeltaNoObject, DefaultQuery As VeltaNoExplorerQuery, Optional Prompt As String = "Enter value:", Optional DefaultValue As String = "") As String Implements IVeltaNoUI.GetUserInput
        Dim UserInputReturnValue As String = Nothing
        ' Explorer-based prompt; Nothing is returned when the user cancels.
        Dim ReferenceForm As New VeltaNoExplorerForm(RootObject, DefaultQuery, Prompt, DefaultValue)
        ReferenceForm.ShowDialog()

        If ReferenceForm.SelectionCancelled = False Then
            UserInputReturnValue = ReferenceForm.UserInputReturnValue
        End If

        ReferenceForm.Close()

        Return UserInputReturnValue
    End Function

    Public Function ShowOpenFileDialog(DefaultDirectory As String, Optional DefaultFileName As String = "", Optional ExtensionFilter As String = "") As String Implements IVeltaNoUI.ShowOpenFileDialog
        Dim ReferenceDialog As New OpenFileDialog
        Dim ReturnValue As String = Nothing


        ReferenceDialog.FileName = DefaultFileName
        ReferenceDialog.InitialDirectory = DefaultDirectory

        If ExtensionFilter <> "" Then
            ReferenceDialog.Filter = ExtensionFilter
        End If

        ' Owned by this form so the dialog stays modal to it. Cancel gives Nothing, and the filter
        ' is set only when one is supplied.
        If ReferenceDialog.ShowDialog(Me) <> DialogResult.Cancel Then
            ReturnValue = ReferenceDialog.FileName
        End If

        Return ReturnValue
    End Function

    Public Function ShowSaveAsFileDialog(DefaultDirectory As String, Optional DefaultFileName As String = "", Optional ExtensionFilter As String = "") As String Implements IVeltaNoUI.ShowSaveAsFileDialog
        Dim ReferenceDialog As New SaveFileDialog
        ' With no filter supplied, the dialog offers only the application's own file extension.
        If ExtensionFilter <> "" Then
            ReferenceDialog.Filter = ExtensionFilter
        Else
            ReferenceDialog.Filter = "VeltaNo Files (*.VeltaNoFile)|*.VeltaNoFile"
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

    Public Overridable Function GetUIStatsForWorkObject(WorkObject As VeltaNoWorkObject) As String Implements IVeltaNoUI.GetUIStatsForWorkObject
        ' Delegates to the first editor form among the opened UIs, and returns an empty string
        ' when none is open.
        For Each ReferenceObject As IVeltaNoUI In VeltaNoGlobalStuff.Session.OpenedUIs
            Dim ReferenceVeltaNoMDIChildEditor As VeltaNoEditorForm = TryCast(ReferenceObject, VeltaNoEditorForm)

            If ReferenceVeltaNoMDIChildEditor IsNot Nothing Then
                Return ReferenceVeltaNoMDIChildEditor.GetUIStatsForWorkObject(WorkObject)
            End If

        Next

        Return ""
    End Function

    Public Overridable Sub SetUIStatsForWorkObject(WorkObject As VeltaNoWorkObject) Implements IVeltaNoUI.SetUIStatsForWorkObject
        ' Only the first editor form found gets the call.
        For Each ReferenceObject As IVeltaNoUI In VeltaNoGlobalStuff.Session.OpenedUIs
            Dim ReferenceVeltaNoMDIChildEditor As VeltaNoEditorForm = TryCast(ReferenceObject, VeltaNoEditorForm)

            If ReferenceVeltaNoMDIChildEditor IsNot Nothing Then
                ReferenceVeltaNoMDIChildEditor.SetUIStatsForWorkObject(WorkObject)
                Exit Sub
            End If

        Next

    End Sub


    ''' <summary>
    ''' Gives the first editor form in the opened-UI list, or Nothing.
    ''' </summary>
    Public Function GetOpenedEditor() As IVeltaNoUI Implements IVeltaNoUI.GetOpenedEditor
        For Each ReferenceObject As IVeltaNoUI In VeltaNoGlobalStuff.Session.OpenedUIs
            Dim ReferenceVeltaNoMDIChildEditor As VeltaNoEditorForm = TryCast(ReferenceObject, VeltaNoEditorForm)

            If ReferenceVeltaNoMDIChildEditor IsNot Nothing Then
                Return ReferenceVeltaNoMDIChildEditor
            End If

        Next

        Return Nothing
    End Function

    Public Function GetOpenedLibrarySelector() As IVeltaNoUI Implements IVeltaNoUI.GetOpenedLibrarySelector
        For Each ReferenceObject As IVeltaNoUI In VeltaNoGlobalStuff.Session.OpenedUIs
            Dim ReferenceLibrarySelector As VeltaNoLibrarySelector = TryCast(ReferenceObject, VeltaNoLibrarySelector)

            If ReferenceLibrarySelector IsNot Nothing Then
                Return ReferenceLibrarySelector
            End If

        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Shared version of GetOpenedEditor typed as the editor form, usable without a form instance.
    ''' </summary>
    Public Shared Function GetOpenedEditorForm() As VeltaNoEditorForm
        For Each ReferenceObject As IVeltaNoUI In VeltaNoGlobalStuff.Session.OpenedUIs
            Dim ReferenceVeltaNoMDIChildEditor As VeltaNoEditorForm = TryCast(ReferenceObject, VeltaNoEditorForm)

            If ReferenceVeltaNoMDIChildEditor IsNot Nothing Then
                Return ReferenceVeltaNoMDIChildEditor
            End If

        Next

        Return Nothing
    End Function


    Public Sub SelectAlternativeSelectedObjectIfRequired() Implements IVeltaNoUI.SelectAlternativeSelectedObjectIfRequired
        Try
            For Each ReferenceItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                ' A single invalid object clears the whole selection. The fallback, or MainView's
                ' root row, is then selected through its Selected property instead of through
                ' AddToSelectedItems.
                If ReferenceItem.SourceVeltaNoObject.IsValid = False Then
                    SelectedVeltaNoUIItems.Clear()

                    If AlternativeSelectedItem IsNot Nothing Then
                        AlternativeSelectedItem.Selected = True
                    Else
                        MainView.TreeView.RootRow.Selected = True
                    End If

                    Exit For
                End If
            Next
        Catch ex As Exception
            ' On any failure the main view's root row is selected, so MainView must exist for this
            ' path.
            MainView.TreeView.RootRow.Selected = True
        End Try

    End Sub

    Public Function IsObjectGraphicallySelected(SourceObject As VeltaNoObject) As Boolean Implements IVeltaNoUI.IsObjectGraphicallySelected
        For Each ReferenceItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            ' The first item for the object decides; a non-graphical wrapper gives False even if a
            ' graphical one follows later.
            If ReferenceItem.SourceVeltaNoObject Is SourceObject Then
                Dim ReferenceGraphicalItem As VeltaNoGraphicalEditorItem = TryCast(ReferenceItem, VeltaNoGraphicalEditorItem)
                If ReferenceGraphicalItem IsNot Nothing Then
                    Return True
                Else
                    Return False
                End If
            End If
        Next

        Return False
    End Function


    Public Sub ClearPressedKeys() Implements IVeltaNoUI.ClearPressedKeys
        PressedKeys.Clear()
    End Sub


    ''' <summary>
    ''' All three "AreSelectedObjects…" checks require every item to pass. For this one and the
    ''' connection-port check, an empty selection gives True.
    ''' </summary>
    Public Function AreSelectedObjectsGraphicalElements() As Boolean Implements IVeltaNoUI.AreSelectedObjectsGraphicalElements
        Try
            For Each ReferenceUIItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                Dim ReferenceGraphicalElement As VeltaNoGraphicalElement = TryCast(ReferenceUIItem.SourceVeltaNoObject, VeltaNoGraphicalElement)

                If ReferenceGraphicalElement Is Nothing Then Return False
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function AreSelectedObjectsConnectionPorts() As Boolean

        Try
            For Each ReferenceUIItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                Dim ReferenceConnectionPort As VeltaNoConnectionPort = TryCast(ReferenceUIItem.SourceVeltaNoObject, VeltaNoConnectionPort)

                If ReferenceConnectionPort Is Nothing Then Return False
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    Public Function AreSelectedObjectsGraphicalEditorItems() As Boolean

        Try

            ' Unlike the two checks above, an empty selection gives False here.
            If SelectedVeltaNoUIItems.Count = 0 Then Return False

            For Each ReferenceUIItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
                Dim ReferenceGraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(ReferenceUIItem, VeltaNoGraphicalEditorItem)

                If ReferenceGraphicalEditorItem Is Nothing Then Return False
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Protected Sub SendPressedKey(KeyChar As Char)


        ' Typed characters are forwarded only when exactly one grid cell is selected, which lets
        ' that cell react to typing.
        If SelectedVeltaNoUIItems.Count <> 1 Then
            Exit Sub
        End If

        Dim ReferenceCell As VeltaNoGridCell = TryCast(SelectedVeltaNoUIItems.InnerList(0), VeltaNoGridCell)

        If ReferenceCell IsNot Nothing Then
            ReferenceCell.GetPressedKey(KeyChar)
        End If
    End Sub

    Public Function AskForLibraryFolder() As VeltaNoLibraryFolder Implements IVeltaNoUI.AskForLibraryFolder
        Dim ReferenceSelector As New VeltaNoLibrarySelector(VeltaNoGlobalStuff.Session.CurrentLibrary)


        ReferenceSelector.ShowDialog()
        ' Refresh runs right after the modal selector closes, so the form repaints over the area
        ' it covered.
        Refresh()
        If ReferenceSelector.SelectionCancelled = True Then
            ReferenceSelector.Close()

            Return Nothing
        Else
            Dim ReturnFolder As VeltaNoLibraryFolder = ReferenceSelector.SelectedLibraryFolder

            ReferenceSelector.Close()
            Return ReturnFolder
        End If
    End Function

    Public Function AskForThumbnail() As VeltaNoGraphicalObject Implements IVeltaNoUI.AskForThumbnail

        Dim ReferenceSelector As New VeltaNoLibrarySelector(VeltaNoGlobalStuff.Session.CurrentLibrary)

        ReferenceSelector.ShowDialog()
        Refresh()

        If ReferenceSelector.SelectionCancelled Then
            ReferenceSelector.Close()
            Return Nothing
        Else
            ' Confirming with nothing selected gives Nothing; otherwise the first selected item's
            ' object is returned if it is a graphical object.
            If ReferenceSelector.SelectedVeltaNoUIItems.Count = 0 Then
                ReferenceSelector.Close()
                Return Nothing
            Else
                Dim ReturnGrahicalObject = TryCast(ReferenceSelector.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, VeltaNoGraphicalObject)

                ReferenceSelector.Close()
                Return ReturnGrahicalObject
            End If
        End If

    End Function

    Public Overridable Sub UpdateAllWorkObjectPropertyDisplay(ModifiedClass As VeltaNoClass) Implements IVeltaNoUI.UpdateAllWorkObjectPropertyDisplay
    End Sub

    Public Overridable Sub UpdateLicenceIndication() Implements IVeltaNoUI.UpdateLicenceIndication

    End Sub

    Public Function ShowToolTip(ToolTipID As VeltaNoTooTipsManager.ToolTipsIDs) As Boolean Implements IVeltaNoUI.ShowToolTip
        ' One tooltip window is kept in the session. It is recreated when it was never made or has
        ' been disposed.
        If VeltaNoGlobalStuff.Session.ToolTipForm Is Nothing OrElse VeltaNoGlobalStuff.Session.ToolTipForm.FormDisposed Then
            VeltaNoGlobalStuff.Session.ToolTipForm = New VeltaNoToolTipViewer()
        End If


        ' A visible tooltip is left alone and False is returned, so a new tip never replaces one
        ' on screen.
        If VeltaNoGlobalStuff.Session.ToolTipForm.FormVisible Then
            Return False
        End If

        VeltaNoGlobalStuff.Session.ToolTipForm.SetToolTip(ToolTipID)
        VeltaNoGlobalStuff.Session.ToolTipForm.ShowForm()

        Return True
    End Function


    Public Overridable Sub ApplyQuickSetupResults(QuickSetupResultsToProcess As VeltaNoQuickSetupResults, Optional ShowFinalMessage As Boolean = True) Implements IVeltaNoUI.ApplyQuickSetupResults

    End Sub


    Public Overridable Sub ReloadCurrentLibrary() Implements IVeltaNoUI.ReloadCurrentLibrary

    End Sub


    Public Overridable Function GetDisplayedView() As IVeltaNoView Implements IVeltaNoUI.GetDisplayedView
        Return ActiveView
    End Function
    Public Overridable Sub ShowOptionsView() Implements IVeltaNoUI.ShowOptionsView

    End Sub

    Public Overridable Sub HideOptionsView() Implements IVeltaNoUI.HideOptionsView

    End Sub
    Public Overridable Sub ShowOptionsViewIfNeeded() Implements IVeltaNoUI.ShowOptionsViewIfNeeded

    End Sub
    Public Overridable Sub FreezeGalveLixDisplay() Implements IVeltaNoUI.FreezeGalveLixDisplay
        If FormRibbon IsNot Nothing Then
            FormRibbon.FreezeControlDrawing()
        End If
    End Sub
    Public Overridable Sub ThawGalveLixDisplay() Implements IVeltaNoUI.ThawGalveLixDisplay
        If FormRibbon IsNot Nothing Then
            FormRibbon.ThawControlDrawing()
        End If
    End Sub

    Public Sub ResetRibbonSettings() Implements IVeltaNoUI.ResetRibbonSettings
        ' Caches are cleared first, the ribbon is re-initialised, and then SetRibbon refills it
        ' from a fresh template; running these out of order would rebuild from stale cached state.
        FormRibbon.ResetCashedValues()
        FormRibbon.InitialiseRibbon()
        SetRibbon()
    End Sub

    Private Shared Sub InitialiseDarkModeIcons()
        ' A new dictionary is made on each call, so rebuilding never adds duplicate keys.
        _DarkModeUIIcons = New Dictionary(Of String, Image)
        For Each Icon As KeyValuePair(Of String, Image) In _StandardUIIcons
            Dim ReferenceImage As Image = Icon.Value
            Dim ReferenceBitmap As Bitmap = TryCast(ReferenceImage, Bitmap)
            Dim FinalImage As Image = Nothing

            If ReferenceBitmap IsNot Nothing Then

                ' Bitmaps get a dark-mode copy; other image types are reused unchanged under the
                ' same key.
                FinalImage = VeltaNoCommonControlTools.GetDarkModeIcon(ReferenceBitmap)
            Else
                FinalImage = ReferenceImage
            End If

            _DarkModeUIIcons.Add(Icon.Key, FinalImage)
        Next
    End Sub
#Region "KeyboardShortcut"
    Public Function GetKeyBoardShortCutForFunctionCall(FunctionCall As String) As HashSet(Of Keys) Implements IVeltaNoUI.GetKeyBoardShortCutForFunctionCall
        Dim ReturnHashSet As New HashSet(Of Keys)

        Dim CurrentKeyBoardShortcuts As String = VeltaNoGlobalStuff.Session.KeyboardShortcuts
        ' Entries are separated by newlines, and each has the form
        ' "FunctionCall/keycode/keycode…". With Keys.ControlKey = 17 and Keys.Z = 90, "Undo/17/90"
        ' gives {ControlKey, Z}.
        Dim Shortcuts As String() = CurrentKeyBoardShortcuts.Split(New String() {vbNewLine}, StringSplitOptions.None)

        For Each Entry As String In Shortcuts
            Dim Cutentries As String() = Entry.Split("/"c)

            ' The name matches after trimming and ignoring case, and the first matching line wins.
            If Cutentries(0).Trim.ToUpper = FunctionCall.Trim.ToUpper Then
                For CutEntryNumber = 1 To Cutentries.GetUpperBound(0)
                    Try
                        ' A part that does not convert to an integer is skipped; the rest of the
                        ' line is still read.
                        ReturnHashSet.Add(CType(CInt(Cutentries(CutEntryNumber)), Keys))
                    Catch ex As Exception

                    End Try
                Next
                Exit For
            End If
        Next

        Return ReturnHashSet
    End Function

    Public Overridable Function GetFunctionCallForKeyBoardShortCut(ShortcutKeys As HashSet(Of Integer)) As String Implements IVeltaNoUI.GetFunctionCallForKeyBoardShortCut
        Dim ReturnValue As String = ""
        Dim CurrentKeyBoardShortcuts As String = VeltaNoGlobalStuff.Session.KeyboardShortcuts

        Try

            Dim Shortcuts As String() = CurrentKeyBoardShortcuts.Split(New String() {vbNewLine}, StringSplitOptions.None)

            For Each Entry As String In Shortcuts
                Dim Cutentries As String() = Entry.Split("/"c)

                ' Only entries with exactly as many key codes as keys held are considered, and the
                ' order of the keys does not matter.
                If Cutentries.GetUpperBound(0) = ShortcutKeys.Count Then
                    Dim CountResemblance As New Integer
                    CountResemblance = 0

                    For CutEntryNumber = 1 To Cutentries.GetUpperBound(0)
                        For Each Key In ShortcutKeys
                            If Key = CInt(Cutentries(CutEntryNumber)) Then
                                CountResemblance += 1
                                Exit For
                            End If
                        Next
                    Next

                    ' Every held key must appear in the entry. For example, held {17, 90} matches
                    ' "Undo/17/90". When two entries share the same keys, such as Delete and Close
                    ' in the defaults, the one listed first wins.
                    If CountResemblance = ShortcutKeys.Count Then
                        Return Cutentries(0)
                    End If
                End If
            Next

        Catch ex As Exception
            ' A non-numeric code anywhere throws on CInt, and the whole lookup then gives an empty
            ' string.
            Return ""
        End Try

        Return ReturnValue
    End Function

    Public Sub SetKeyBoardShortCutForFunctionCall(FunctionCall As String, KeyboardShortcuts As HashSet(Of Keys)) Implements IVeltaNoUI.SetKeyBoardShortCutForFunctionCall
        Dim ReturnHashSet As New HashSet(Of Keys)

        Dim CurrentKeyBoardShortcuts As String = VeltaNoGlobalStuff.Session.KeyboardShortcuts
        Dim Existing As Boolean = False
        Dim ShortCuts As New List(Of String)
        Dim Shortcut As String

        ' The whole setting is rebuilt line by line: every line for this function call is replaced
        ' with the new keys, and all other lines are kept.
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

        ' A function call with no existing line gets a new line at the end.
        If Existing = False Then
            Dim NewKeyboardShortcutStructure As String = GetKeyboardShortcutFormatedSettingValue(FunctionCall, KeyboardShortcuts)
            ShortCuts.Add(NewKeyboardShortcutStructure)
        End If

        Dim FinalsettingValue As String = ""
        For Each Shortcut In ShortCuts
            ' A separator is added only once text has been written, so blank leading entries do
            ' not produce leading newlines.
            If FinalsettingValue.Trim <> "" Then FinalsettingValue &= vbNewLine
            FinalsettingValue &= Shortcut
        Next

        ' The rebuilt string replaces the session setting in one assignment.
        VeltaNoGlobalStuff.Session.KeyboardShortcuts = FinalsettingValue
    End Sub


    Private Function GetKeyboardShortcutFormatedSettingValue(FunctionCall As String, KeyboardShortcut As HashSet(Of Keys)) As String
        ' A blank function call gives an empty line rather than a bare key list.
        If FunctionCall Is Nothing OrElse FunctionCall.Trim = "" Then Return ""
        Dim NewSettingStructure As String = FunctionCall

        ' Codes follow the set's enumeration order. For example, Undo with {ControlKey, U} gives
        ' "Undo/17/85"; an empty set gives just "Undo", which GetKeyBoardShortCutForFunctionCall
        ' reads back as no keys.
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

    Private Function InitialiseKeyboardShortcutSetting() As VeltaNoSetting Implements IVeltaNoUI.InitialiseKeyboardShortcutSetting
        ' Registers the string setting in the session and fills it with the default map below;
        ' each line has the stored form "Name/code[/code]" that the lookup methods parse.
        Dim ReferenceSetting As VeltaNoSetting = VeltaNoGlobalStuff.Session.AddSetting("KeyBoardShortcutsSetting", VeltaNoSetting.Types.String, "", False, True, False, False)

        Dim DefaultString As String = ""

        ' ControlKey and ShiftKey are the plain modifier key codes that KeyDown records in
        ' PressedKeys, so these are the values that combinations are matched against.
        DefaultString = "Undo/" & CInt(Keys.ControlKey).ToString & "/" & CInt(Keys.Z).ToString & vbNewLine
        DefaultString &= "Redo/" & CInt(Keys.ControlKey).ToString & "/" & CInt(Keys.Y).ToString & vbNewLine
        ' Several defaults share keys: Delete for Delete and Close, Escape for CancelSelection and
        ' SelectionMode, F5 for both catalogue commands. For lookup by keys, the line listed first
        ' wins.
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
        DefaultString &= "AssignFromCatalogueForLayout/" & CInt(Keys.F5).ToString & vbNewLine

        ' The trailing newline leaves an empty last entry, which matches only an empty key set.
        ReferenceSetting.Value(True) = DefaultString

        Return ReferenceSetting
    End Function

    Public Overridable Sub ExecuteShortcutKeys(PressedKeys As HashSet(Of Integer))
        ' Shortcut execution belongs to the ribbon, so nothing runs before it exists.
        If FormRibbon Is Nothing Then Exit Sub
        FormRibbon.ExecuteShortCutKeys(PressedKeys)
    End Sub

    Public Function GetShortCutLabelForGraphicalObject(GraphicalObject As VeltaNoGraphicalObject, Optional WithoutParenthesis As Boolean = False) As String
        If GraphicalObject Is Nothing Then Return ""
        Dim CatalogueID As String = ""
        ' Objects without a catalogue ID property or value have no label.
        If GraphicalObject.CatalogueIDProperty IsNot Nothing Then CatalogueID = GraphicalObject.CatalogueIDProperty.GetValue(GraphicalObject).Trim
        If CatalogueID = "" Then Return ""

        ' Uses the same key under which ShowMessage(GraphicalObject, …) stores thumbnail
        ' shortcuts.
        Dim FunctionCall As String = "SelectLibraryThumbnail:" & CatalogueID

        Dim ShortCuts = GetKeyBoardShortCutForFunctionCall(FunctionCall)

        If ShortCuts Is Nothing OrElse ShortCuts.Count = 0 Then Return ""

        Dim ReturnLabel As String = ""

        For Each ReferenceKey As Integer In ShortCuts
            If ReturnLabel <> "" Then
                ReturnLabel &= " + "

            End If

            ' Key values are turned back into enum names, with the control and delete names
            ' shortened. For example, {ControlKey, K} gives "(CTRL + K)", or "CTRL + K" without
            ' parentheses.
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

    Public Function GetSelectedUnassignedIOs() As VeltaNoDictionary

        Dim ReturnDictionary As New VeltaNoDictionary


        ' An I/O is found directly or through a workblock that represents it; only unassigned I/Os
        ' are returned.
        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceIO As VeltaNoPLCIO = TryCast(Item.SourceVeltaNoObject, VeltaNoPLCIO)
            Dim ReferenceBlock As VeltaNoWorkBlock = TryCast(Item.SourceVeltaNoObject, VeltaNoWorkBlock)

            Select Case True
                Case ReferenceIO IsNot Nothing
                    If ReferenceIO.IsUnassignedIO Then ReturnDictionary.Add(ReferenceIO)
                Case ReferenceBlock IsNot Nothing
                    ReferenceIO = TryCast(ReferenceBlock.RepresentedWorkObject, VeltaNoPLCIO)

                    If ReferenceIO IsNot Nothing Then
                        If ReferenceIO.IsUnassignedIO Then ReturnDictionary.Add(ReferenceIO)
                    End If
            End Select
        Next

        Return ReturnDictionary
    End Function
    Protected Function AreAssignedIOsSelected() As Boolean
        ' Every item must be an I/O that is assigned and has a non-blank description; an empty
        ' selection gives True.
        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceIO As VeltaNoPLCIO = TryCast(Item.SourceVeltaNoObject, VeltaNoPLCIO)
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

    Protected Function AreUnusedDeviceIOsSelected() As Boolean
        ' Scanning stops at the first non-I/O with False, or at the first assigned I/O with a
        ' blank description with True; an empty selection gives False.
        For Each Item As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim ReferenceIO As VeltaNoPLCIO = TryCast(Item.SourceVeltaNoObject, VeltaNoPLCIO)
            Select Case True
                Case ReferenceIO Is Nothing
                    Return False
                Case ReferenceIO.IsAssigned AndAlso ReferenceIO.Description.Trim = ""
                    Return True
            End Select
        Next

        Return False
    End Function

    Public Shadows Function MeasureText(InputText As String, ReferenceFont As Font) As Size Implements IVeltaNoUI.MeasureText

        ' The Graphics object is disposed by the Using block. ToSize truncates the measured size,
        ' so 12.7 by 9.2 becomes 12 by 9.
        Using CG As Graphics = Me.CreateGraphics
            Return CG.MeasureString(InputText, ReferenceFont).ToSize
        End Using

    End Function


    Private Sub VeltaNoForm_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' Keys are ignored while a background threading process runs.
        If VeltaNoThreadingProcess.ThreadingInProcess = True Then Exit Sub

        ' Pressing a Windows key sets the shared flag, and the branch just below clears it at
        ' once, so the Windows key itself is never recorded as part of a shortcut.
        If e.KeyCode = Keys.LWin OrElse e.KeyCode = Keys.RWin Then
            WindowsButtonPressed = True
        End If

        If WindowsButtonPressed Then
            WindowsButtonPressed = False
        Else

            ' Escape clears every held key first, so it always forms a shortcut on its own.
            If e.KeyCode = Keys.Escape Then
                PressedKeys.Clear()
                PressedKeys.Add(e.KeyCode)
            Else
                ' KeyCode and KeyValue carry the same integer for a key, so the test and the add
                ' refer to the same entry.
                If Not PressedKeys.Contains(e.KeyCode) Then PressedKeys.Add(e.KeyValue)
            End If
            ' With Ctrl held, the cursor is reset to the default arrow.
            If My.Computer.Keyboard.CtrlKeyDown = True Then Me.Cursor = Cursors.Default
            ' Matching runs on every KeyDown, including auto-repeat, using the keys held at that
            ' moment.
            ExecuteShortcutKeys(PressedKeys)
        End If
    End Sub

    Private Sub VeltaNoForm_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MyBase.KeyPress

        SendPressedKey(e.KeyChar)
    End Sub

    Private Sub VeltaNoForm_KeyUp(sender As Object, e As KeyEventArgs) Handles MyBase.KeyUp


        ' Releasing a Windows key clears the shared flag; while the flag is set, no key-up is
        ' processed.
        If e.KeyCode = Keys.LWin OrElse e.KeyCode = Keys.RWin Then
            WindowsButtonPressed = False
        End If

        If WindowsButtonPressed Then Exit Sub

        ' Each released key leaves the held set before the active view reacts to it.
        If PressedKeys.Contains(e.KeyCode) Then PressedKeys.Remove(e.KeyValue)
        If ActiveView IsNot Nothing Then
            ActiveView.ReactToKeyPress(e.KeyCode)
        End If
    End Sub
    Private Sub VeltaNoForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The ribbon is first filled at Load, once the constructor has created the form, its
        ' ribbon and its selection list.
        SetRibbon()
    End Sub

    Private Sub VeltaNoForm_MouseWheel(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel
        ' The wheel is routed to whichever scrollable control other code registered as being under
        ' the mouse, and is ignored when none is.
        If ControlUnderMouse IsNot Nothing Then
            ControlUnderMouse.ReactToMouseScroll(e)
        End If

    End Sub
    Private Sub VeltaNoForm_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' The visible overlay is resized to stay below the ribbon and cover the rest of the window
        ' after each resize.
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
    ''' Shared by all form instances, so the Windows-key state carries across windows.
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
    ''' Shared across forms and cleared by both InitialiseUserFunctionCall and
    ''' CloseUserFunctionCall. While True, Shift and Ctrl do not make AddToSelectedItems additive.
    ''' </summary>
    Public Shared Property ViewBeingActivated As Boolean = False
    Private _DarkScreen As Label
    ''' <summary>
    ''' Created by the constructor and never replaced; Refresh and SizeChanged still check it for
    ''' Nothing before use.
    ''' </summary>
    Protected ReadOnly Property DarkScreen As Label
        Get
            Return _DarkScreen
        End Get
    End Property
End Class
