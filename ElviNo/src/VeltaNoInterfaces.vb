Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Shared enums and interfaces between the kernel and the user interface. Changing a member
''' signature here forces every implementing class to change with it.
''' </summary>
Public Module VeltaNoInterfaces


    ''' <summary>
    ''' This enum represents the Setups for the various types of user interface, i.e. options and main interface.
    ''' </summary>
    ''' <remarks>This is used by the view class as two setups are passed instead of the object. It is also used by the Explorer Queries.</remarks>
    Public Enum VeltaNoViewSetups
        ''' <summary>
        ''' Values are explicit, so reordering the members keeps their integer values.
        ''' </summary>
        TreeViewOnly = 0
        TreeViewAndGraphicalDisplay = 1
        GraphicalDisplayOnly = 2
        ForOptionTreeView = 3
        None
        Experimental
        ExplorerView
        FlatView
        [Default]
        Integrated
        Explorer
        Classic
        SelectObjects
        Workflow
        FollowInContextOfCurrentView
        Equipment
        MultipleItems
        TreeView
        Root
        HOME
        CreateNew
        CurrentViewNoSubFolders
        GridAndTabs
        ShowAllWithTree
        GraphicalObject
        GraphicalImport
        Sheets
        AsTree
        AsSplit
        CreateObjects
        FullControls
        NoControls
        NormalView
        Standard
        Schematics
        VeltaNoObjectPropertySetup
        Window
        PartButtons
        FullSelection
        Explore
        Insert
        ShowProject
        New_sheet_size_creator
        Dialog
        SingleSelectionMode
        SELECT_FROM_SET
        CurrentView
        NormalVeltaNoViewWithExplorerOpenedToActiveSheet
        SingleWorkFlow
        AllModule
        DetailView
        CreateViewSetup
        CatalogueTabSetup
        Current_View
        UseCurrentViewSetup
        List
        SETUP_UNDEFINED
        Classes
        ReadWriteView
        [Structure]
    End Enum

    'This enum defines the setup for tree views.
    Public Enum TreeViewSetups
        ''' <summary>
        ''' Explicit values; any code that stores or compares these as integers depends on them.
        ''' </summary>
        RootObjectOnly = 0
        RootObjectWithFields = 1
        RootObjectWithQuery = 2
        RootObjectWithQueryAndWorkSheet = 3
        RootObjectWithQueryAndFields = 4
        [Partial]
        SingleSelect
        ExploreAsUserListTreeView
        NoTree
        ExecuteQuery
        Hierarchy
        OnlyCurrentQuery
        RestrictDown
        StandardVisibleTreeview
        ExploreAsExplorer
        TreeView
        ThreeView
        NoTreeview
        ImmediateFilterQuery
        ShowFieldsAndExecuteQuery
        FirstDirectSubRowsExpanded
        Selection
        ExplorerMode
        MultipleSelection
        [Single]
        EXPAND_ALL
        ShowClassExplorerQuery
        icons
        BrowserElement
        Grid
        SelectedItemAndChildren
        EmptyTree
        Undefined
        FieldsExpanded
        SubRowsExpanded
        MultiSelect
        UsageComponent
        NewTreeForm
        SelectItems
        Classes
        NoRootStandardSetup
        SingleSelection
        None
        No_TreeView
        SimpleTreeView
        DefaultTreeView
        CableTypeContextView
        ComboTreeView
        FolderViewer
        ClassesOnly
        CreateTreeViewSetup
        ExplorerTreeView
        Show_All_System
        FlatView
        DisplayAllObjects
        NewTV4
        SETUP_UNDEFINED
        NamesOnly
        ' The explorer form's names for the first setups (kernel callers pass 0, 1, 2: root only,
        ' fields expanded, query run).
        Query = RootObjectWithQuery
        [Default] = RootObjectOnly
        NewQuery = RootObjectWithQueryAndWorkSheet
        QueryExpanded = RootObjectWithQueryAndFields
        Expanded = RootObjectWithFields
    End Enum

#Region "VeltaNoUIObject"

    ''' <summary>
    ''' Contract implemented by each user interface window. The ShowMessage overloads are told apart
    ''' only by their parameter types, so a new overload must not repeat an existing parameter list.
    ''' </summary>
    Public Interface IVeltaNoUI

        ReadOnly Property HasFocus As Boolean

        ReadOnly Property Handle As IntPtr

        ''' <summary>
        ''' This function displays a message and returns the respons.
        ''' </summary>
        Function ShowMessage(ByVal MessageText As String, ByVal Buttons As MessageBoxButtons, ByVal Icon As MessageBoxIcon) As System.Windows.Forms.DialogResult

        ''' <summary>
        ''' This function gets a message and it returns a string representing the ID of the button clicked.
        ''' </summary>
        Function ShowMessage(ByVal Message As VeltaNoMessage) As String

        ''' <summary>
        ''' This overload takes a ribbon item and returns a DialogResult, unlike the VeltaNoMessage
        ''' overload, which returns a String.
        ''' </summary>
        Function ShowMessage(ByVal RibbonItem As VeltaNoRibbonItem) As System.Windows.Forms.DialogResult

        ''' <summary>
        ''' This function shows the message text associated with the given tutorial ID.
        ''' </summary>
        Function ShowMessage(ByVal MessageText As String, ByVal TutorialID As String) As String

        Property CancelSelectOnDoubleClick As Boolean
        ''' <summary>
        ''' Returns the entered text as a String; Buttons and Icon are the Windows Forms enums.
        ''' </summary>
        Function GetUserInput(ByVal MessageText As String, ByVal DefaultResponse As String, ByVal Buttons As System.Windows.Forms.MessageBoxButtons, ByVal Icon As System.Windows.Forms.MessageBoxIcon) As String

        Sub Refresh()
        Sub RefreshSelectedObjects()

        ReadOnly Property SelectedVeltaNoUIItems() As VeltaNoSelectedUIItemList
        ''' <summary>
        ''' All three optional flags default to False.
        ''' </summary>
        Sub AddToSelectedItems(ByVal Item As IVeltaNoUIItem, Optional ByVal SkipSetRibbon As Boolean = False, Optional DontClearSelection As Boolean = False, Optional ByVal FromMutiSelection As Boolean = False)

        ''' <summary>
        ''' This procedure will select an object in the VeltaNo UI as soon as one is available. It
        ''' is typically called after an objects is deleted.
        ''' </summary>
        Sub EnsureAnObjectIsSelected()
        Property ShowGrid As Boolean
        ''' <summary>
        ''' This property gets or sets the ShowSubGrid property.
        ''' </summary>
        Property ShowSubGrid As Boolean

        ''' <summary>
        ''' This read/write property is set to True indicates when the UI is in selection mode and a selection area is in process.
        ''' </summary>
        Property SelectionAreaInProcess As Boolean

        ''' <summary>
        ''' This read only boolean property returns a boolean which is true when the view is modal.
        ''' </summary>
        ReadOnly Property Modal As Boolean

        Sub SetRibbon()

        ''' <summary>
        ''' This property sets or gets which raibbon item is displayed in red. This is typically used by the UserD-efinedFunction procedure.
        ''' </summary>
        Property ActiveDrawingObjectRibbonItem As VeltaNoRibbonItem

        ''' <summary>
        ''' This procedure selects the last created object.
        ''' </summary>
        Sub SelectLastCreatedObject()
        ''' <summary>
        ''' Keyed by string; the default Dictionary comparer is case-sensitive unless the
        ''' implementation supplies another.
        ''' </summary>
        ReadOnly Property VeltaNoResourcesIcons As Dictionary(Of String, System.Drawing.Image)

        ''' <summary>
        ''' IVeltaNoRibbon declares a member with the same name and signature.
        ''' </summary>
        Sub ResetIdleFunctions()

        ''' <summary>
        '''This read/write boolean property states when a use action is in process. When True, some UI action will be disallowed. 
        ''' </summary>
        Property UserActionInProcess() As Boolean

        ''' <summary>
        ''' SelectedPath and Prompt default to empty strings, and AllowCreate defaults to True.
        ''' </summary>
        Function BrowseForFolder(Optional ByVal SelectedPath As String = "", Optional ByVal Prompt As String = "", Optional ByVal AllowCreate As Boolean = True) As String

        ''' <summary>
        ''' This function invalidates the statusbar.
        ''' </summary>
        Sub InvalidateStatusBar()

        ''' <summary>
        ''' Point here is System.Drawing.Point, from the file's Imports.
        ''' </summary>
        Sub SetLastMouseCoordinate(ByVal CurrentMouseCoordinates As Point)

        ''' <summary>
        ''' This procedure sets the last zoom ratio.
        ''' </summary>
        Sub SetLastZoomRatio(ByVal ZoomRatio As Single)

        ''' <summary>
        ''' This procedure sets the current graphical editor user function call. This is typically only used by the RalraRia assembly.
        ''' </summary>
        Sub SetLastIdleFunction(ByVal FunctionCall As String)

        ''' <summary>
        ''' This read only property returns true if an option is highlighted (such as referenced field).
        ''' </summary>
        ReadOnly Property OptionsHighlighted As Boolean

        ''' <summary>
        ''' This property is set with a function and it returns with the ribbon item currently set as highlighted. A highlighted item is highlighted in orange.
        ''' </summary>
        Property OptionHighlightRibbonItem() As VeltaNoRibbonItem

        ''' <summary>
        ''' This procedure intializes or uninitalizes a userfunctioncall.
        ''' </summary>
        ''' <param name="FunctionCall">This string can start with "Initialise_" or "Uninitialise_". INitialise will initilise the function and Uninitialise will close it.</param>
        Sub CloseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal ForceRefresh As Boolean = False)

        ''' <summary>
        ''' This function opens an Open File Dialog.
        ''' </summary>
        ''' <param name="ExtensionFilter">This is the extension filter. For example "XML Files (*.xml)|*.xml"</param>
        ''' <returns>Returns "" if nothing should be returned.</returns>
        Function ShowOpenFileDialog(ByVal DefaultDirectory As String, Optional ByVal DefaultFileName As String = "", Optional ByVal ExtensionFilter As String = "") As String

        ''' <summary>
        ''' This function opens a save as dialog and returns the selected file path.
        ''' </summary>
        Function ShowSaveAsFileDialog(ByVal DefaultDirectory As String, Optional ByVal DefaultFileName As String = "", Optional ByVal ExtensionFilter As String = "") As String

        ''' <summary>
        ''' This procedure sets the UI after a a control is selected.
        ''' </summary>
        Sub SetUIAfterMultiSelect(ByVal Item As IVeltaNoUIItem, ByVal CurrentView As IVeltaNoView)

        ''' <summary>
        ''' This function returns the object for the opended editor.
        ''' </summary>
        Function GetOpenedEditor() As VeltaNoInterfaces.IVeltaNoUI

        ''' <summary>
        ''' This function returns the object for the opened library selector.
        ''' </summary>
        Function GetOpenedLibrarySelector() As VeltaNoInterfaces.IVeltaNoUI

        ''' <summary>
        ''' This function opens or sets a view of a library or work file.
        ''' </summary>
        ''' <param name="FullFilePath">This string represents the full path of the file, library, KMX file, a module, etc.</param>
        ''' <returns>Returns the view.</returns>
        Function OpenView(ByVal FullFilePath As String) As IVeltaNoView
        Function OpenView(ByVal SourceObject As VeltaNoObject, Optional ByVal ApplyFullZoom As Boolean = False, Optional ByVal SkipRootSelection As Boolean = False) As IVeltaNoView
        Function OpenView(ByVal SourceGraphicalElement As VeltaNoGraphicalElement) As IVeltaNoView


        Sub SetHighlightPerOption()

        ''' <summary>
        ''' This procedure selects an alternative selected object. If the parent item is acceptting the alternative selected object, which is actually the selected item in the ribbon of figure 5, the is returned. Otherwise a search
        ''' is performed for the last child acceptting the alternatie selected item. This procedure is called in the VeltaNoItemMouseUp procedure.
        ''' </summary>
        Sub SelectAlternativeSelectedObjectIfRequired()

        Sub ClearPressedKeys()

        ''' <summary>
        ''' This property gets the library editor UI.
        ''' </summary>
        ReadOnly Property LibraryEditor() As IVeltaNoLibraryEditor

        ''' <summary>
        ''' This read/write property is used by the userform sub to temporarily store the control that is underneath the mouse cursor.
        ''' </summary>
        Property ControlUnderMouse As IVeltaNoScrollableControl
        Sub ZoomAll()
        Sub UpdateLicenceIndication()

        ''' <summary>
        ''' This procedure sets all the opened UI in Idle mode. The active ribbon is passed and refreshed.
        ''' </summary>
        ''' <param name="SelectActiveTab">If this boolean is True then the active ribbon tab will be selected before being refreshed.</param>
        Sub SetToIdle(Optional SelectActiveTab As Boolean = True,
                      Optional ByVal CloseGraphicalEditorUserFunctionCallRequired As Boolean = True)
        Sub Close()

        ''' <summary>
        ''' This function fires the tooltipform with the given tooltip ID and returns true if a tooltip is shown.
        ''' </summary>
        ''' <param name="ToolTipID">This string represents the tooltip ID. This is a string created with a enum. The text is extracted and used as a tooltip for slection.</param>
        ''' <returns>Returns true if the tooltip is set to display.</returns>
        ''' <remarks>If the option to shpw the tool tips is set to false this procedure does not do aniything.</remarks>
        Function ShowToolTip(ToolTipID As VeltaNoTooTipsManager.ToolTipsIDs) As Boolean

        ReadOnly Property ToolTipShown As Boolean

        ''' <summary>
        ''' This procedure is called when the Quick Setup form has been closed and the Apply button has been pressed. WHen this procedure is called the VeltaNo session knows how many new units/Modules/Works should be added and the various setting results.
        ''' This procedure simply adds these object to the current VeltaNoUI.
        ''' </summary>
        Sub ApplyQuickSetupResults(QuickSetupResultsToProcess As VeltaNoQuickSetupResults,
                                   Optional ByVal ShowFinalMessage As Boolean = True)

        Sub ReloadCurrentLibrary()
        Sub InvalidateViews()
        Sub ShowOptionsView()
        Sub HideOptionsView()

        ''' <summary>
        ''' This procedure can be called when the option view is being hidden. If no object are currently selected this will make sure the option view is indeed hidden.
        ''' </summary>
        Sub ShowOptionsViewIfNeeded()

        ''' <summary>
        ''' This procedure freezes the display of the graphical component of the UI.
        ''' </summary>
        ''' <remarks>This is used to avoid flickering when adding big elements.</remarks>
        Sub FreezeGalveLixDisplay()

        ''' <summary>
        ''' This procedure thaws the display of the graphical component of the UI.
        ''' </summary>
        Sub ThawGalveLixDisplay()
        Sub ResetRibbonSettings()

        ''' <summary>
        ''' This function returns the list of keyboard shortcuts for the UI.
        ''' </summary>
        Function GetKeyBoardShortCutForFunctionCall(ByVal FunctionCall As String) As HashSet(Of System.Windows.Forms.Keys)

        ''' <summary>
        ''' This function returns the function call for the given keyboard shortcut, if one is found.
        ''' </summary>
        ''' <param name="PressedKeys">This parameter shall be a list of integer values specifying the key codes in the HashSet(of System.Windows.Forms.Keys).</param>
        Function GetFunctionCallForKeyBoardShortCut(ByVal PressedKeys As HashSet(Of Integer)) As String

        ''' <summary>
        ''' Shortcuts are set and read as Windows Forms Keys, while
        ''' GetFunctionCallForKeyBoardShortCut takes integer key codes, so callers convert between
        ''' the two.
        ''' </summary>
        Sub SetKeyBoardShortCutForFunctionCall(ByVal FunctionCall As String, ByVal KeyboardShortcuts As HashSet(Of System.Windows.Forms.Keys))

        ''' <summary>
        ''' This function shows a message on top of screen similar to the ShowMessage.
        ''' </summary>
        Function ShowMessage(ByVal MessageText As String, ByVal Buttons As List(Of String), ByVal Icon As System.Windows.Forms.MessageBoxIcon) As String
        Function ShowMessage(ByVal GraphicalObject As VeltaNoGraphicalObject, ByVal ReferencedUI As IVeltaNoUI) As System.Windows.Forms.DialogResult
        Function GetUserInput(ByVal RootObject As VeltaNoObject, ByVal DefaultQuery As VeltaNoExplorerQuery, Optional ByVal Prompt As String = "Enter value:", Optional ByVal DefaultValue As String = "") As String

        ReadOnly Property ActiveView As IVeltaNoView
        Function AreSelectedObjectsGraphicalElements() As Boolean
        Function AskForLibraryFolder() As VeltaNoLibraryFolder
        Function AskForThumbnail() As VeltaNoGraphicalObject
        Default ReadOnly Property DefaultTitleBlocks(SheetClass As VeltaNoClass) As VeltaNoDictionary
        ReadOnly Property DisplayLargeCursorCross As Boolean
        Sub ExecuteFunctionCall(RibbonItem As VeltaNoRibbonItem, Optional MultiItems As Boolean = False)
        Function GetDisplayedView() As IVeltaNoView
        Function GetUIStatsForWorkObject(WorkObject As VeltaNoWorkObject) As String
        Property GraphicalDisplayShowOrHideGridRibbonItem As VeltaNoRibbonItem
        Property GraphicalDisplayZoomAllRibbonItem As VeltaNoRibbonItem
        Property GraphicalDisplayZoomWindowRibbonItem As VeltaNoRibbonItem
        Function InitialiseKeyboardShortcutSetting() As VeltaNoSetting
        Function InitialiseUserFunctionCall(FunctionCall As String, Optional SuspendRefresh As Boolean = False) As Boolean
        Function IsObjectGraphicallySelected(SourceObject As VeltaNoObject) As Boolean
        Function MeasureText(InputText As String, ReferenceFont As Font) As Size
        Sub SetActiveView(CurrentView As IVeltaNoView)
        Sub SetShowGridRibbonItemStatus(ShouldInitialseGridDisplay As Boolean)
        Sub SetUIStatsForWorkObject(WorkObject As VeltaNoWorkObject)
        Property ShowConnectionPointRibbonItem As VeltaNoRibbonItem
        ' Kernel callers that leave ModalView out use the picked objects (e.g. CreateTerminalStrip,
        ' AddWorkObject, ChangeSheetSize): through this interface the explorer is modal by default.
        Function ShowExplorer(RootObject As VeltaNoObject, Optional ViewSetup As VeltaNoInterfaces.VeltaNoViewSetups = VeltaNoInterfaces.VeltaNoViewSetups.[Default], Optional TreeViewSetup As VeltaNoInterfaces.TreeViewSetups = VeltaNoInterfaces.TreeViewSetups.SelectedItemAndChildren, Optional EditProperty As String = "", Optional DefaultQuery As VeltaNoExplorerQuery = Nothing, Optional ModalView As Boolean = True, Optional ActiveTab As String = "", Optional DefaultSelectAll As Boolean = False, Optional AllowPropertySelection As Boolean = False, Optional ByRef CancelClicked As Boolean = False, Optional CancelSelectOnDoubleClick As Boolean = False) As List(Of VeltaNoObject)
        Function ShowPLCBlockPerModulesSelector() As VeltaNoPLCModule.BlocksPerModule
        Property SourceNavigationObject As VeltaNoWorkObject
        Sub UpdateAllWorkObjectPropertyDisplay(ModifiedClass As VeltaNoClass)
        Property ZoomWindowEnabled As Boolean
        Sub RemoveFromSelectedItems(SourceObject As VeltaNoObject, Optional FromMultiSelect As Boolean = False)
    End Interface

    ''' <summary>
    ''' Explicit values; SubHitTest receives one of these as its MouseAction.
    ''' </summary>
    Public Enum MouseActions
        Click = 0
        DoubleClick = 1
        MouseDown = 2
        MouseUp = 3
        MouseMove = 4
        MouseRightClick
        MouseOver = MouseMove
        MouseDoubleClick = DoubleClick
        MouseClick = Click
        LeftMouseButtonClick = Click
        MouseButtonClick = Click
        Move = MouseMove
    End Enum

    ''' <summary>
    ''' HitTest returns an item rather than a Boolean, so the result can be a different item from
    ''' the one asked.
    ''' </summary>
    Public Interface IVeltaNoUIItem

        ''' <summary>
        ''' This function tests if the mouse is over a UIItem. If so then the UIItem being hit is returned.
        ''' </summary>
        ''' <param name="MousePosition">This read only property is the unscaled mouse position.</param>
        ''' <param name="SurfaceTest">This boolean is set to true if only surfaces are tested.</param>
        Function HitTest(ByVal MousePosition As Point, Optional ByVal SurfaceTest As Boolean = False) As IVeltaNoUIItem

        Property Selected As Boolean
        ''' <summary>
        ''' Unlike Selected, this has no setter, so implementations compute it.
        ''' </summary>
        ReadOnly Property SelectedIndirect As Boolean
        Property MouseOver As Boolean
        Property IndirectMouseOver As Boolean

        ''' <summary>
        ''' Unlike HitTest, this receives the mouse action and button and returns nothing.
        ''' </summary>
        Sub SubHitTest(ByVal MousePosition As Point, ByVal MouseAction As MouseActions, ByVal MouseButton As Windows.Forms.MouseButtons)

        ''' <summary>
        ''' This procedure is used to set the tooltip in the grid.
        ''' </summary>
        Sub SetGridToolTip()

        ''' <summary>
        ''' This procedure invalidated the items area.
        ''' </summary>
        Sub Refresh(Optional Redraw As Boolean = True)

        ''' <summary>
        ''' This procedure draws the selected object.
        ''' </summary>
        Sub DrawSelected(ByVal GridGraphics As System.Drawing.Graphics,
                          ByVal BackColor As System.Drawing.Color,
                          Optional ByVal Delta As Point = Nothing)

        ''' <summary>
        ''' Declared as a read-only property despite its Get prefix.
        ''' </summary>
        ReadOnly Property GetView As VeltaNoInterfaces.IVeltaNoView

        ''' <summary>
        ''' This function draws the mouse over for this object.
        ''' </summary>
        Sub DrawIndirectSelection(ByVal ControlGraphics As System.Drawing.Graphics,
                               ByVal MousePosition As Point)

        ''' <summary>
        ''' This procedure draws the mouse over for this item.
        ''' </summary>
        Sub DrawMouseOver(ByVal ControlGraphics As System.Drawing.Graphics)

        ReadOnly Property GraphicsOwnerControl As Control

        ReadOnly Property InducedParenthoodLevel As Integer

        ReadOnly Property SourceVeltaNoObject As VeltaNoObject
    End Interface

    Public Interface IVeltaNoSplashScreen

        Property ProgressBarValue As Integer
        Sub UpdateProgressBar()
        Sub Show()
        Sub Close()

    End Interface

    Public Interface IVeltaNoView

        Sub Invalidate()
        ReadOnly Property ParentVeltaNoUI As IVeltaNoUI
        ''' <summary>
        ''' Same signature as on IVeltaNoMenuCaller: pass a template to extend, or Nothing for a new
        ''' one, and use the returned template. The shown implementations create a new template when
        ''' given Nothing.
        ''' </summary>
        Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        Function IsActiveView() As Boolean


        ''' <summary>
        '''This boolean is used to see if the the grapical display is shown.
        ''' </summary>
        Property GraphicalDisplayShown As Boolean
        Property TreeViewShown As Boolean
        ''' <summary>
        ''' This procedure treats hot key entry to this view.
        ''' </summary>
        ''' <param name="KeyCode">This parameter is the code of the pressed key.</param>
        Sub ReactToKeyPress(ByVal KeyCode As System.Windows.Forms.Keys)

    End Interface

    ''' <summary>
    ''' IVeltaNoUI.LibraryEditor returns this type; it also carries every IVeltaNoView member.
    ''' </summary>
    Public Interface IVeltaNoLibraryEditor
        Inherits IVeltaNoView


        ReadOnly Property ContourPen As System.Drawing.Pen

        Property MouseOverObject As IVeltaNoUIItem


        ''' <summary>
        ''' Width and Font are writable, while the pen, brush, icons and colours declared here are
        ''' read-only.
        ''' </summary>
        Property Width As Integer

        Property Font As Font

        ReadOnly Property FontBrush As SolidBrush

        Property BackColor As System.Drawing.Color


        ReadOnly Property ExpendedIcon As System.Drawing.Image
        ReadOnly Property CollapsedIcon As System.Drawing.Image

        Property MultiPhaseItem As VeltaNoRibbonItem

        Sub Refresh()

        Sub SetThumbnailsPositions()

        Property SuspendRefresh As Boolean

        ReadOnly Property BackGroundColor As Color

        ReadOnly Property SelectedBackGroundColor As Color

        ReadOnly Property MouseOverBackGroundColor As Color

        ''' <summary>
        ''' This procedure executes shortcut keys.
        ''' </summary>
        ''' <returns>Returns True if a key has been executed.</returns>
        Function ExecuteShortcutKeys(ByVal PressedKeys As HashSet(Of Integer)) As Boolean


        Sub SetThumbnailViewer(Optional ByVal CurrentLibrary As VeltaNoLibraryFolder = Nothing)
    End Interface

    ''' <summary>
    ''' Left, Top, Right and Bottom are read-only, while Width and Height are writable.
    ''' </summary>
    Public Interface IVeltaNoTreeViewItem
        Inherits IVeltaNoUIItem

        ReadOnly Property Left As Integer

        ReadOnly Property Top As Integer

        Property Width As Integer

        Property Height As Integer

        ReadOnly Property Right As Integer

        ReadOnly Property Bottom As Integer


        ReadOnly Property ItemRegion As Region


        Sub ResetPositions()


        Sub FreezeCalculatedPositions()

        Sub Remove()

        ReadOnly Property SelectableArea As Rectangle
        ReadOnly Property HighlightedArea As Rectangle


        Property SelectedBackColor As Color
        Property MouseOverBackColor As Color

        Sub DrawDraggedOver(ByVal GridGraphics As Drawing.Graphics)

        Function CanPasteOn(ByVal GridItemToPasteOn As IVeltaNoUIItem) As Boolean

        Function SetAlternativeSelectedItem() As IVeltaNoUIItem

        Sub Cut()
        Sub Copy()
        Sub Paste()


    End Interface

    ''' <summary>
    ''' Its Remove has the same signature as IVeltaNoTreeViewItem.Remove.
    ''' </summary>
    Public Interface IVeltaNoGraphicalEditorItem
        Inherits IVeltaNoUIItem

        Sub Remove()
        Sub SetSelection()

        Sub CloseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal ForceRefresh As Boolean = False)
        Sub ExecuteFunctionCall(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Function InitialiseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal SuspendRefresh As Boolean = False) As Boolean
    End Interface

    Public Interface IVeltaNoGridRowExecutedQuery
        Sub RemoveOwnerView()
        ReadOnly Property AllowMoveChildren() As Boolean
        ReadOnly Property AreSubRowsSibblings() As Boolean
        ReadOnly Property BelongsToHiddenGridView() As Boolean
        ReadOnly Property Bottom() As Integer
        ReadOnly Property DisplayedArea() As Rectangle
        Function Draw(Optional ByVal GridGraphics As Graphics = Nothing, Optional ByVal MouseOver As Boolean = False, Optional ByVal RefreshObject As Boolean = False) As Graphics
        Sub DrawDraggedOver(ByVal GridGraphics As System.Drawing.Graphics)
        Function GetFartherestDimensions() As System.Drawing.Point
        Property HasBeenDisplayed As Boolean
        Property Height As Integer
        ReadOnly Property HighlightedArea() As System.Drawing.Rectangle
        Function HitTest(ByVal MousePosition As System.Drawing.Point, Optional ByVal SurfaceTest As Boolean = False) As VeltaNoInterfaces.IVeltaNoUIItem
        ReadOnly Property IsDefaultQuery() As Boolean
        ReadOnly Property IsRootQuery() As Boolean
        Property LastRefreshTime As DateTime
        Property LastUpdateRowTime As DateTime
        ReadOnly Property Left() As Integer
        ReadOnly Property QueryResult() As VeltaNoQueryResult
        Sub Refresh(Optional ByVal ReDraw As Boolean = True)
        Sub Remove()
        Sub ResetPositions()
        ReadOnly Property Right() As Integer
        Property RowHeaderWidth As Integer
        Property ShowHiddenColumns As Boolean
        ReadOnly Property ShowIndexAsRowValue() As Boolean
        ReadOnly Property SourceQuery() As ElviNo.VeltaNoExplorerQuery
        ReadOnly Property SourceVeltaNoObject() As ElviNo.VeltaNoObject
        ReadOnly Property SourceVeltaNoWorkObject() As VeltaNoWorkObject
        ReadOnly Property Top() As Integer
        ReadOnly Property WidestTextColumn() As Integer
        Property Width As Integer
        Function GetCorrespondingListBlock() As VeltaNoListBlock
    End Interface

#End Region

#Region "Value holder"


    ''' <summary>
    ''' RawList takes an optional ProcessQuery that defaults to True, so reading or writing RawList
    ''' without an argument passes True.
    ''' </summary>
    Public Interface IVeltaNoValueHolder

        ''' <summary>
        ''' This read write property gets or sets the name of the value holder object.
        ''' </summary>
        Property Name() As String

        ''' <summary>
        ''' This property gets or sets the raw value of the value holder.
        ''' </summary>
        Property RawList(Optional ByVal ProcessQuery As Boolean = True) As String

        ''' <summary>
        ''' Uses the same VeltaNoQueryResult type as IVeltaNoQueryResultCarrier.
        ''' </summary>
        Sub ResetValue(ByVal NewQueryResult As VeltaNoQueryResult)

        ReadOnly Property QueryResults As List(Of VeltaNoQueryResult)


        ''' <summary>
        '''This read only boolean property indicates if the value can be typed in.
        ''' </summary>
        ''' <returns>Returns True if the value can be typed in and false if it can not.</returns>
        ReadOnly Property ValueCanBeTypedIn() As Boolean

        ''' <summary>
        ''' This read-only property returns the clean name of the value holder.
        ''' </summary>
        ReadOnly Property CleanName As String


        ''' <summary>
        ''' This read/write boolean property states when the connection point is from a renumbering process. This is used between the two renumbering phases, renumbering process and renumbering execuation. Before running a renumbering the link queries will not
        ''' be resolved. For this is is set, again for performance reason. This property is only used within the Kernel, never from Viewer or from Editor.
        ''' </summary>
        Property FromRenumberingProcess As Boolean

        ReadOnly Property IsVisibleValueHolder As Boolean
        ReadOnly Property IsValueTypeNumerical As Boolean

        ''' <summary>
        ''' This writable flag is separate from the ProcessQuery argument of RawList.
        ''' </summary>
        Property ProcessQueries As Boolean


        Function GetValue(ByVal Parent As VeltaNoObject, Optional ByVal ProcessQuery As Boolean = True) As String
        Function SetValue(ByVal ParentObject As VeltaNoObject, ByVal Value As String, Optional ByVal DisplayUniquenessControlMessage As Boolean = True, Optional ByVal SkipUniquenessControl As Boolean = False) As IVeltaNoValueHolder
        ReadOnly Property ValueType As VeltaNoSetting.Types
        Property ListType As VeltaNoSetting.ListTypes
        ReadOnly Property List(ByVal ParentObject As VeltaNoObject) As List(Of String)
        Function GetRawList() As String
        ReadOnly Property DisplayedValue(ByVal ParentObject As VeltaNoObject, Optional ByVal InterpretValue As Boolean = True) As String
        Property Priority As VeltaNoPropertyDefinition.Priorities
        Property MappingOperation As VeltaNoPropertyDefinition.MappingOperations
        ReadOnly Property IsWorkIDProperty(ByVal ParentWorkObject As VeltaNoWorkObject) As Boolean
        ReadOnly Property IsCatalogueIDProperty(ByVal ParentWorkObject As VeltaNoWorkObject) As Boolean
        ReadOnly Property Environment(Optional ByVal LoadIfEmpty As Boolean = True) As VeltaNoEnvironment
        Property Displayed As Boolean
        Sub ResetValueForRenumbering(ByVal ParentObject As VeltaNoObject)
        Event ValueHolderChanged(ByVal ParentObject As VeltaNoObject)
        ''' <summary>
        ''' The value for the given parent object, queries evaluated (same as GetValue(ParentObject)).
        ''' </summary>
        Default ReadOnly Property Item(ByVal ParentObject As VeltaNoObject) As String

    End Interface

#End Region

#Region "Rest of VeltaNoInterfaces"
    ''' <summary>
    ''' This interface is used by the Connection points and sub connection points to implement connection points copy/paste functionnality.
    ''' </summary>
    Public Interface IVeltaNoConnectionPointCarrier
        ''' <summary>
        ''' The brackets only escape the identifiers; the members are ConnectionPoints and
        ''' AllSubConnectionPoints.
        ''' </summary>
        ReadOnly Property [ConnectionPoints] As VeltaNoDictionary
        ReadOnly Property [AllSubConnectionPoints] As VeltaNoDictionary
        ''' <summary>
        ''' Has the same interface type, so carriers can form a parent chain.
        ''' </summary>
        ReadOnly Property ParentConnectionPointCarrier As IVeltaNoConnectionPointCarrier

        ''' <summary>
        '''This procedure adds a new connection point to the given object. To be still directly added to he parent of this connection point this object must implement IVeltaNoConnectionPointCarrier interface. This is done for DeviceModel.
        ''' Cable work and theline types.
        '''The connection point is not added to the parent port, that is left to the task of procedure calling this.
        ''' </summary>
        ''' <param name="ScaledMousePosition">This parameter is omitted if the function is not called from a mouse up within the graphical display of a VeltaNoSheet.</param>
        Sub AddConnectionPoint(ByVal ScaledMousePosition As Point)
    End Interface

    ''' <summary>
    ''' SetQueryResults has a single-result overload and a list overload; RemoveQueryResults takes
    ''' an optional replacement that defaults to Nothing.
    ''' </summary>
    Public Interface IVeltaNoQueryResultCarrier
        ReadOnly Property QueryResults As List(Of ElviNo.VeltaNoQueryResult)
        Sub SetQueryResults(ByVal QueryResult As VeltaNoQueryResult)
        Sub SetQueryResults(ByVal QueryResults As List(Of VeltaNoQueryResult))
        Sub RemoveQueryResults(Optional NewQueryResult As VeltaNoQueryResult = Nothing)
        Sub QueryResultRequeried(ByVal NewQueryResult As VeltaNoQueryResult)
    End Interface

    Public Interface IVeltaNoToolTipForm
        Sub SetToolTip(ToolTipID As VeltaNoTooTipsManager.ToolTipsIDs)
        Sub ShowForm()
        ReadOnly Property FormVisible As Boolean
        ReadOnly Property FormDisposed As Boolean

    End Interface


    ''' <summary>
    ''' VeltaNoCustomRibbonItem.AddToMenuAndRibbonTemplate takes its CallerObject as this type and
    ''' hands it to the ribbon item together with the item's FunctionCall text.
    ''' </summary>
    Public Interface IVeltaNoMenuCaller
        ''' <summary>
        '''This sub performs a specific VeltaNo function. This function is typically being called by a hot key or the context menu or a ribbon item.
        ''' </summary>
        ''' <param name="RibbonItem">This parameter indicates if the call originates from a ribbon item. This makes some ribbon adjustment easier.</param>
        Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem,
                                Optional ByVal MultiItems As Boolean = False)

        ''' <summary>
        ''' Follows the same template convention as IVeltaNoView.GetRibbonTemplate.
        ''' </summary>
        Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        ''' <summary>
        ''' This procedure intializes or uninitalizes a userfunctioncall.
        ''' </summary>
        ''' <param name="FunctionCall">This string can start with "Initialise_" or "Uninitialise_". Initialise will initilise the function and Uninitialise will close it.</param>
        ''' <param name="SuspendRefresh">This boolean when set to true does not refresh the screen.</param>
        ''' <returns>Returns true if the user function call is initiated.</returns>
        Function InitialiseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal SuspendRefresh As Boolean = False) As Boolean

        ''' <summary>
        ''' This procedure intializes or uninitalizes a userfunctioncall.
        ''' </summary>
        ''' <param name="FunctionCall">This string can start with "Initialise_" or "Uninitialise_". INitialise will initilise the function and Uninitialise will close it.</param>
        Sub CloseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal ForceRefresh As Boolean = False)

    End Interface

    Public Interface IVeltaNoMainEditor
        Sub SelectSession()
        Sub ApplyQuickSetupResults(ByVal QuickSetupResultsToProcess As ElviNo.VeltaNoQuickSetupResults, Optional ByVal ShowFinalMessage As Boolean = True)
        Property CableIndicatorInsertionItem As ElviNo.VeltaNoRibbonItem
        Sub CloseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal ForceRefresh As Boolean = False)
        Property ElementsToLayout As ElviNo.VeltaNoDictionary
        Sub ExploreListBlock(ByVal CurrentListBlock As ElviNo.VeltaNoListBlock)
        Sub FreezeGalveLixDisplay()
        Function GetDisplayedView() As ElviNo.VeltaNoInterfaces.IVeltaNoView
        Sub HideOptionsView()
        Function InitialiseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal SuspendRefresh As Boolean = False) As Boolean
        Property IsAutomaticallyOpeningViews As Boolean
        ReadOnly Property LibraryEditor As IVeltaNoLibraryEditor
        Property ListBlockToSplit As ElviNo.VeltaNoWorkBlock
        Function OpenView(UItem As IVeltaNoUIItem) As IVeltaNoView
        Property OrientedConnectionsProcessItem As ElviNo.VeltaNoRibbonItem
        Sub ReloadCurrentLibrary()
        Sub SetGridSnapRibbonItemStatus()
        Sub ShowOptionsView()
        Sub ShowOptionsViewIfNeeded()
        Sub ShowWelcomeForm(Optional ByVal ForceDisplay As Boolean = False)
        Sub ThawGalveLixDisplay()
        Sub UpdateLicenceIndication()
    End Interface

    ''' <summary>
    ''' IVeltaNoUI.ControlUnderMouse is of this type. FreezeControlDrawing and ThawControlDrawing are
    ''' declared as a pair.
    ''' </summary>
    Public Interface IVeltaNoScrollableControl

        Sub ReactToMouseScroll(ByVal e As MouseEventArgs)


        Sub FreezeControlDrawing()

        Sub ThawControlDrawing()

    End Interface

    ''' <summary>
    ''' ParentVeltaNoForm links the ribbon back to its owning IVeltaNoUI.
    ''' </summary>
    Public Interface IVeltaNoRibbon

        ''' <summary>
        ''' Two overloads: one takes the rectangle to invalidate, the other takes no area.
        ''' </summary>
        Sub RibbonInvalidate(ByVal invalidatedArea As Rectangle)
        Sub RibbonInvalidate()
        ReadOnly Property RibbonWidth As Integer
        ReadOnly Property ToolTipHelp As ToolTip
        Property PreviousItemHit As VeltaNoRibbonItem

        Function IsIdleItem(ByVal RibbtonItem As VeltaNoRibbonItem) As Boolean
        Sub SetToolTipText(ByVal ToolTipText As String,
                           ByVal ToolTipDescription As String,
                           ByVal MousePosition As Point)

        Property PreviousActiveTabName As String

        ReadOnly Property ParentFormIsModal As Boolean

        ReadOnly Property ParentVeltaNoForm As IVeltaNoUI

        Sub ResetIdleFunctions()

        ''' <summary>
        ''' This procedure adds a ribbon item to the list of idle functions.
        ''' </summary>
        Sub AddToIdleItems(ByVal RibbonItem As VeltaNoRibbonItem)

        ''' <summary>
        ''' This function returns the ribbon item when a function call is passed as parameter. It returns nothing if the function call is not found.
        ''' </summary>
        ''' <param name="FunctionCall">This string represents the function call.</param>
        Function GetIdleItemByFunctionCall(ByVal FunctionCall As String) As VeltaNoRibbonItem

        ''' <summary>
        ''' Returns the idle function as a String; GetIdleItemByFunctionCall maps such a string to
        ''' its VeltaNoRibbonItem, or to Nothing if it is not found.
        ''' </summary>
        Function GetCurrentIdleFunction() As String
        ReadOnly Property RibbonHeight As Integer

    End Interface

    Public Interface IVeltaNoSubRoutedElement

        ReadOnly Property IsRouted As Boolean

        ReadOnly Property DerivedLength As Integer
        ReadOnly Property ID As String
        ReadOnly Property RoutedThrough(ByVal Exclusive As Boolean) As VeltaNoDictionary
        ReadOnly Property RoutedThroughConnections As VeltaNoDictionary
    End Interface

    Public Interface IVeltaNoRoutableElement

        ReadOnly Property [RoutedThroughConnections] As VeltaNoDictionary

        Sub RouteThroughHarness()
        ReadOnly Property [HarnessExtremityConnectionPoints] As VeltaNoDictionary
        Sub ResetLength()


        ReadOnly Property ID As String
        ReadOnly Property RoutedThrough(ByVal Exclusive As Boolean) As VeltaNoDictionary
    End Interface

    Public Interface IVeltaNoGraphicalDisplay
        Sub PasteGraphicalObjects()
        Sub CancelClickAndDrag()
        Sub CloseGraphicalEditorUserFunctionCall(FunctionCall As String)
        Sub InitialiseAlignObjects(RibbonItem As VeltaNoRibbonItem)
        Sub InitialiseConnectionNumberOnAxis(RibbonItem As VeltaNoRibbonItem)
        Sub InitialiseListBlockInsertion(ByVal HeaderList As VeltaNoListHeader)
        Sub InsertListBlock()
        Sub ReactToKeyPress(ByVal KeyCode As Keys)
        Sub ReactToMouseScroll(ByVal e As System.Windows.Forms.MouseEventArgs)
        Sub ResetAllIdleFunctions()
        ReadOnly Property SourceVeltaNoDrawingImport() As VeltaNoDrawingImport
        ReadOnly Property SourceVeltaNoGraphicalElement() As VeltaNoGraphicalElement
        Property SourceVeltaNoObject As VeltaNoObject
    End Interface

    Public Interface IVeltaNoBasicWire
        ReadOnly Property [ConnectedPorts] As VeltaNoDictionary
        ReadOnly Property ID As String

        Sub ResetLength()
    End Interface

    Public Interface IVeltaNoRepresentativeObject
        Function GetSecondaryObjectsToCopy() As VeltaNoDictionary
    End Interface
#End Region


    Public Interface IVeltaNoTreeView
        Property BeingUpdatedBy As IVeltaNoUIItem
        ReadOnly Property CloseButtonFillBrush As SolidBrush
        ReadOnly Property CloseXPen As System.Drawing.Pen
        Sub Draw(Optional ByVal GridGraphics As Graphics = Nothing)
        Property GridToolTipOwnerGridItem As IVeltaNoUIItem
        Function HitTest(ByVal HitPoint As Point) As IVeltaNoUIItem
        ReadOnly Property MouseOverCloseXPen As System.Drawing.Pen
        Property MouseOverExpandeFieldsIcon As IVeltaNoTreeViewItem
        Property MouseOverExpandeRowIcon As IVeltaNoTreeViewItem
        Sub RefreshTreeView()
        Sub ResetDisplay(Optional ByVal Initialising As Boolean = False)
        Sub ResetPositions()
        Sub ResetToolTip(ByVal GirdItem As IVeltaNoUIItem)
        Sub ResizeAccordingToContent()
        Sub SetRowHeightAndTopValues()
        Property SuspendTreeViewRefresh As Boolean
        ReadOnly Property TreeViewHeight As Integer
        Property VerticalOffSet As Integer
    End Interface

    Public Interface IVeltaNoGridRowItem
        Function AddExecutedQuery(ByVal SourceQuery As VeltaNoExplorerQuery)
        ReadOnly Property BackColor As Color
        ReadOnly Property Bottom As Integer
        Function CanPasteOn(ByVal GridItemToPasteOn As IVeltaNoUIItem) As Boolean
        Sub CloseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal ForceRefresh As Boolean = False)
        ReadOnly Property Displayed As Boolean
        Sub DrawIndirectSelection(ByVal ControlGraphics As System.Drawing.Graphics, ByVal MousePosition As System.Drawing.Point)
        Sub DrawMouseOver(ByVal ControlGraphics As Graphics)
        Sub DrawPotentialBridgelinesPassingOver(ByVal ControlGraphics As Graphics)
        Sub DrawSelected(GridGraphics As Graphics, BackColor As Color, Optional Delta As Point = Nothing)
        ReadOnly Property ExtendedArea As Rectangle
        Property FieldsExpanded As Boolean
        ReadOnly Property ForeColor As Color
        Function GetUIStateForGridRow() As String
        Property Height As Integer
        ReadOnly Property HighestTextCell As Integer
        ReadOnly Property HighlightedArea As Rectangle
        ReadOnly Property Index As Integer
        Property IndirectMouseOver As Boolean
        ReadOnly Property InducedParenthoodLevel As Integer
        Function InitialiseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal SuspendRefresh As Boolean = False) As Boolean
        Function IsShownInContextOf(ByVal TreeViewQueryName As String) As Boolean
        ReadOnly Property Left As Integer
        Property MouseOver As Boolean
        Property MouseOverBackColor As Color
        Sub Refresh(Optional ByVal Redraw As Boolean = True)
        Sub RefreshSourceObject()
        Property Selected As Boolean
        Property SelectedBackColor As Color
        ReadOnly Property SelectedIndirect As Boolean
        ReadOnly Property SourceVeltaNoObject As VeltaNoObject
        ReadOnly Property Top As Integer
        Sub UpdateCellsAccordingToClass(ByVal ModifiedClass As VeltaNoClass)
        ReadOnly Property WidestTextCell As Integer
        Property Width As Integer
    End Interface

    Public Interface IVeltaNoControl
        Sub FreezeControlDrawing()
        Sub Invalidate()
        ReadOnly Property ParentVeltaNoUI As IVeltaNoUI
        Sub ThawControlDrawing()
    End Interface

End Module
