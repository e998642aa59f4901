' Presents one library graphical object as a selectable, ribbon-driven item inside a thumbnail
' viewer of the library editor. Selection is not stored on the item: Selected reads and changes
' the selected-items list held by the view's parent UI, matching items by the object they wrap.
' GetRibbonTemplate assembles the ribbon from the active view's template and the object's own
' template, then reshapes it and adds size, rotation, default-object and multi-phase items, most
' of them naming this item as caller. ExecuteFunctionCall receives those clicks by function-call
' string and acts on the object or its library. It then re-selects the item, resets the viewer's
' dimensions and has the editor form rebuild the ribbon, while most drawing and hit-test members
' required by the UI item interface stay empty.
Imports System.Drawing
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces

''' <summary>
''' Acts both as a UI item the editor can select and as the menu caller behind its own ribbon items,
''' so one instance both builds ribbon entries and handles their clicks.
''' </summary>
Public Class VeltaNoThumbnailViewerItem
    Implements IVeltaNoUIItem
    Implements IVeltaNoMenuCaller

#Region "Cosntants"
    ''' <summary>
    ''' Function-call strings that link the ribbon items built in GetRibbonTemplate to the Select
    ''' Case in ExecuteFunctionCall; a ribbon item reaches its branch only when both sides use the
    ''' same constant, so changing a value here changes both ends together.
    ''' </summary>
    Const cstMakeSmallThumbnail As String = "MakeSmallThumbnail"
    Const cstMakeMediumThumbnail As String = "MakeMediumThumbnail"
    Const cstMakeLargeThumbnail As String = "MakeLargeThumbnail"
    Const cstSetTitleBlockAsDefault As String = "SetTitleBlockAsDefault"
    Const cstSetTerminalstripHeaderAsDefault As String = "SetTerminalstripHeaderAsDefault"
    Const cstSetConnectionAsDefault As String = "SetConnectionAsDefault"
    Const cstSetTerminalSymbolAsDefault As String = "SetTerminalSymbolAsDefault"
    Const cstSetCableindicatorAsDefault As String = "SetCableindicatorAsDefault"
#End Region

#Region "Declarations"
    ''' <summary>
    ''' Not fixed after construction: a size change in ExecuteFunctionCall replaces it with the
    ''' object returned by the library folder, and every property that reads the wrapped object then
    ''' sees the replacement.
    ''' </summary>
    Dim _Thumbnail As VeltaNoGraphicalObject
    'Thumbnail corresponds to the underlying thumbnail in the library folder
    Dim _ParentThumbnailViewer As VeltaNoThumbnailViewer
#End Region

#Region "Constructors and initialisers"
    ''' <summary>
    ''' Stores both references as given, with no checks; the viewer is needed by GetView,
    ''' GraphicsOwnerControl, ThumbnailArea and the tail of ExecuteFunctionCall, and the thumbnail
    ''' by nearly every other member.
    ''' </summary>
    Sub New(ByVal Thumnail As VeltaNoGraphicalObject, ByVal ThumbnailViewer As VeltaNoThumbnailViewer)
        _Thumbnail = Thumnail
        _ParentThumbnailViewer = ThumbnailViewer
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property Thumbnail() As VeltaNoGraphicalObject
        Get
            Return _Thumbnail
        End Get
    End Property

    Public ReadOnly Property ParentThumbnailViewer() As VeltaNoThumbnailViewer
        Get
            Return _ParentThumbnailViewer
        End Get
    End Property

    ''' <summary>
    ''' The view is the viewer's library editor; several methods TryCast it back to
    ''' VeltaNoLibraryEditor to reach the editor form, and the Selected getter treats a Nothing view
    ''' as not selected.
    ''' </summary>
    Public ReadOnly Property GetView() As IVeltaNoView Implements IVeltaNoUIItem.GetView
        Get
            Return ParentThumbnailViewer.ParentLibraryEditor
        End Get
    End Property

    ''' <summary>
    ''' Drawing for this item happens on the viewer control itself, since the item has no control of
    ''' its own.
    ''' </summary>
    Public ReadOnly Property GraphicsOwnerControl() As Control Implements IVeltaNoUIItem.GraphicsOwnerControl
        Get
            Return ParentThumbnailViewer
        End Get
    End Property

    ''' <summary>
    ''' Indirect hover is not tracked for thumbnails: the getter returns False and the setter
    ''' discards the value.
    ''' </summary>
    Public Property IndirectMouseOver() As Boolean Implements IVeltaNoUIItem.IndirectMouseOver
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as IndirectMouseOver: reads give False and writes are ignored.
    ''' </summary>
    Public Property MouseOver() As Boolean Implements IVeltaNoUIItem.MouseOver
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Selected property with change
    ''' When the item is set as selected, it ensures that it is added to the list of
    ''' selected items, else it is removed from that list. The main code that triggers
    ''' this mechanism is that which maps the Selected(s) of the items e.g. thumbnail 
    '''ported symbols on the thumbnails in the thumbnail editor.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Selected() As Boolean Implements IVeltaNoUIItem.Selected
        Get
            'Returns false if no view is active, which happens even when the application has just started and no editor is open
            If GetView Is Nothing Then Return False

            ' IsItemSelected scans the shared selection list, so the answer reflects the parent UI
            ' at the moment of the call rather than a cached flag.
            If IsItemSelected() Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            ' Reading Selected here rescans the selection list; leaving early when nothing changes
            ' keeps the item from being added twice and avoids a redundant deselection and tooltip
            ' call.
            If value = Selected Then Exit Property

            'Trap when no active view e.g. no editor open or no controller set
            If GetView Is Nothing OrElse GetView.ParentVeltaNoUI Is Nothing Then Exit Property

            ' Selecting appends this item to the parent UI's selection; deselecting does not
            ' remove the item directly but hands over to EnsureAnObjectIsSelected on the parent
            ' UI.
            If value Then
                'Add to list of selected
                GetView.ParentVeltaNoUI.AddToSelectedItems(Me, False, False, False)
            Else
                'Ensure object is deselected, but don't change focus
                GetView.ParentVeltaNoUI.EnsureAnObjectIsSelected()
            End If
            ' Runs after either branch, leaving the grid tooltip decision to the session's tooltip
            ' manager for this item's graphical object.
            VeltaNoGlobalStuff.Session.ToolTipsManager.DisplayToolTipIfRequired(VeltaNoTooTipsManager.ToolTipsIDs.Grid, SourceGraphicalObject)
        End Set
    End Property

    ''' <summary>
    ''' Thumbnails have no indirect selection, so this is always False.
    ''' </summary>
    Public ReadOnly Property SelectedIndirect() As Boolean Implements IVeltaNoUIItem.SelectedIndirect
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns the current field value, so after a size change it yields the replacement object
    ''' rather than the one passed to the constructor.
    ''' </summary>
    Public ReadOnly Property SourceVeltaNoObject() As VeltaNoObject Implements IVeltaNoUIItem.SourceVeltaNoObject
        Get
            Return _Thumbnail
        End Get
    End Property

    ''' <summary>
    ''' Drawing, rotation and the class-name checks in GetRibbonTemplate all reach the wrapped
    ''' object through this property.
    ''' </summary>
    Public ReadOnly Property SourceGraphicalObject() As VeltaNoGraphicalObject
        Get
            ' _Thumbnail is declared as VeltaNoGraphicalObject, so this cast gives Nothing only
            ' when _Thumbnail is Nothing.
            Return TryCast(SourceVeltaNoObject, VeltaNoGraphicalObject)
        End Get
    End Property


    ''' <summary>
    ''' Resolves the library folder that owns the thumbnail, whether the thumbnail sits directly in
    ''' the folder or inside one of its size subfolders; any other parent gives Nothing. The size
    ''' and default-setting commands use the result without a check, so they need a thumbnail with
    ''' one of these two parents.
    ''' </summary>
    Private ReadOnly Property ParentLibraryFolder() As VeltaNoLibraryFolder
        Get
            'Trap if via library folder
            Dim TestParentLibraryFolder As VeltaNoLibraryFolder
            ' First case: the direct parent is the library folder itself.
            TestParentLibraryFolder = TryCast(Thumbnail.Parent, VeltaNoLibraryFolder)
            If Not TestParentLibraryFolder Is Nothing Then Return TestParentLibraryFolder

            'Trap if via thumbnail size folder
            Dim TestParentLibraryFolderSubFolder As VeltaNoLibraryThumnailSizeFolder
            ' Second case: the parent is a size subfolder, so the folder is one level further up;
            ' a parent of neither type ends the search with Nothing.
            TestParentLibraryFolderSubFolder = TryCast(Thumbnail.Parent, VeltaNoLibraryThumnailSizeFolder)
            If TestParentLibraryFolderSubFolder Is Nothing Then Return Nothing
            Return TestParentLibraryFolderSubFolder.ParentLibraryFolder
        End Get
    End Property


    ''' <summary>
    ''' Non-Nothing only when the wrapped object is a VeltaNoConnection; GetRibbonTemplate uses it
    ''' to decide whether to add the multi-phase section.
    ''' </summary>
    Public ReadOnly Property ThumbnailConnectionObject() As VeltaNoConnection
        Get
            Return TryCast(SourceVeltaNoObject, VeltaNoConnection)
        End Get
    End Property

    ''' <summary>
    ''' The rectangle comes from the viewer, which lays out the thumbnails; the item passes only its
    ''' graphical object.
    ''' </summary>
    Public ReadOnly Property ThumbnailArea() As System.Drawing.Rectangle
        Get
            Return ParentThumbnailViewer.GetThumnailArea(SourceGraphicalObject)
        End Get
    End Property

    ''' <summary>
    ''' A constant level of one for every thumbnail item.
    ''' </summary>
    Public ReadOnly Property InducedParenthoodLevel As Integer Implements IVeltaNoUIItem.InducedParenthoodLevel
        Get
            Return 1
        End Get
    End Property

#Region "Selection"
    ''' <summary>
    ''' Determines whether an item is selected in the thumbnail list.
    ''' It is assumed that objects cannot be duplicated, else the code must be
    ''' amended.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsItemSelected() As Boolean
        ' Walks the parent UI's selected items and skips any that are not thumbnail items; an
        ' empty list returns False. The caller must make sure GetView and its ParentVeltaNoUI are
        ' set before this runs.
        For Each ParentVeltaNoUIItem As IVeltaNoUIItem _
        In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
            Dim ParentVeltaNoThumbnailViewerItem As VeltaNoThumbnailViewerItem
            ParentVeltaNoThumbnailViewerItem = TryCast(ParentVeltaNoUIItem, VeltaNoThumbnailViewerItem)
            If Not ParentVeltaNoThumbnailViewerItem Is Nothing Then
                ' Compares with Is, so a match means the same wrapped object instance; another
                ' item wrapping that instance also makes this one report selected.
                If ParentVeltaNoThumbnailViewerItem.SourceVeltaNoObject Is SourceVeltaNoObject Then Return True
            End If
        Next
        ' Reached when no selected thumbnail item wraps this object, including when the list is
        ' empty.
        Return False
    End Function
#End Region

#End Region

#Region "Methods"

#Region "Selection Methods"
    ''' <summary>
    ''' Left empty, like DrawMouseOver, Refresh, SetGridToolTip and SubHitTest below; the UI item
    ''' contract is met without drawing or hit handling for these cases.
    ''' </summary>
    Public Sub DrawIndirectSelection(ByVal ControlGraphics As System.Drawing.Graphics, ByVal MousePosition As System.Drawing.Point) Implements IVeltaNoUIItem.DrawIndirectSelection
        'Do nothing
    End Sub

    Public Sub DrawMouseOver(ByVal ControlGraphics As System.Drawing.Graphics) Implements IVeltaNoUIItem.DrawMouseOver
        'Do nothing
    End Sub

    ''' <summary>
    ''' This interface overload draws nothing; selection drawing for thumbnails goes through the
    ''' overload below, which also takes the graphical display.
    ''' </summary>
    Public Sub DrawSelected(ByVal GridGraphics As System.Drawing.Graphics, ByVal BackColor As System.Drawing.Color, Optional ByVal Delta As System.Drawing.Point = Nothing) Implements IVeltaNoUIItem.DrawSelected
        'Do nothing
    End Sub

    ''' <summary>
    ''' Draws the selection through the wrapped object's own DrawSelected, passing the display's
    ''' zoom ratio and the display's own BackColor in place of the BackColor argument; whether the
    ''' view is active is read at draw time from GetView.
    ''' </summary>
    Public Sub DrawSelected(GraphicalDisplay As VeltaNoGraphicalDisplay, ByVal GridGraphics As System.Drawing.Graphics, ByVal BackColor As System.Drawing.Color, Optional ByVal Delta As System.Drawing.Point = Nothing, Optional ByVal InducedAngle As Integer = 0)
        ' Built fresh on every draw, keyed by the display's root element and by this object, each
        ' with an empty string as value.
        Dim InducedDictionary As New VeltaNoDictionary
        InducedDictionary.Add(GraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoGraphicalElement, "")
        InducedDictionary.Add(SourceGraphicalObject, "")
        SourceGraphicalObject.DrawSelected(InducedDictionary, GridGraphics, GraphicalDisplay.ZoomRatio, GraphicalDisplay.BackColor, GetView.IsActiveView(), Delta, True, True, True, InducedAngle, 1.0F, Nothing, Nothing)
    End Sub


    ''' <summary>
    ''' Returns Nothing in every case, so this item never reports itself or a child as hit through
    ''' this route.
    ''' </summary>
    Public Function HitTest(ByVal MousePosition As System.Drawing.Point, Optional ByVal SurfaceTest As Boolean = False) As VeltaNoInterfaces.IVeltaNoUIItem Implements IVeltaNoUIItem.HitTest
        'Do nothing
        Return Nothing
    End Function

    Public Sub Refresh(Optional ByVal Redraw As Boolean = True) Implements IVeltaNoUIItem.Refresh
        'Do nothing
    End Sub

    Public Sub SetGridToolTip() Implements IVeltaNoUIItem.SetGridToolTip
        'Do nothing
    End Sub

    Public Sub SubHitTest(ByVal MousePosition As System.Drawing.Point, ByVal MouseAction As MouseActions, ByVal MouseButton As System.Windows.Forms.MouseButtons) Implements IVeltaNoUIItem.SubHitTest
        'Do nothing
    End Sub
#End Region

#Region "Ribbon management"
    ''' <summary>
    ''' Forwards to the session, passing False whatever ForceRefresh says.
    ''' </summary>
    Public Sub CloseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal ForceRefresh As Boolean = False) Implements IVeltaNoMenuCaller.CloseUserFunctionCall
        VeltaNoGlobalStuff.Session.CloseUserFunctionCall(FunctionCall, False)
    End Sub

    ''' <summary>
    ''' Dispatches a ribbon click by its function-call string. Size changes are bracketed by
    ''' Initialise and Close calls with refresh suspended; default toggles, opening and rotation go
    ''' to private helpers; an unknown string matches no case and only runs the common tail. The
    ''' tail re-selects this item unless an object was opened, resets the viewer's dimensions,
    ''' closes the function call and has the editor form rebuild the ribbon, so the ribbon shows the
    ''' new size or default state.
    ''' </summary>
    Public Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False) Implements IVeltaNoMenuCaller.ExecuteFunctionCall
        ' Only the open case sets this flag, which makes the tail skip re-selecting this item.
        Dim OpeningObject As Boolean = False            'Flag
        Select Case RibbonItem.FunctionCall
            Case cstMakeSmallThumbnail
                InitialiseUserFunctionCall(cstMakeSmallThumbnail, True)
                ' ParentLibraryFolder is resolved from the old thumbnail before the assignment;
                ' the object SetThumbnailSize returns becomes the wrapped thumbnail, so later
                ' selection matching and ribbon state use it.
                _Thumbnail = ParentLibraryFolder.SetThumbnailSize(Thumbnail, VeltaNoLibraryFolder.ThumbnailSizes.SmallThumbnail)
                ' Pairs with the Initialise call above; the common tail calls
                ' CloseUserFunctionCall again with the same string.
                CloseUserFunctionCall(cstMakeSmallThumbnail)
            Case cstMakeMediumThumbnail
                InitialiseUserFunctionCall(cstMakeMediumThumbnail, True)
                _Thumbnail = ParentLibraryFolder.SetThumbnailSize(Thumbnail, VeltaNoLibraryFolder.ThumbnailSizes.MediumThumbnail)
                CloseUserFunctionCall(cstMakeMediumThumbnail)
            Case cstMakeLargeThumbnail
                InitialiseUserFunctionCall(cstMakeLargeThumbnail, True)
                _Thumbnail = ParentLibraryFolder.SetThumbnailSize(Thumbnail, VeltaNoLibraryFolder.ThumbnailSizes.LargeThumbnail)
                CloseUserFunctionCall(cstMakeLargeThumbnail)
            ' Each default toggle refreshes the ribbon through the parent UI itself, and the tail
            ' then rebuilds it again through the editor form.
            Case cstSetTerminalstripHeaderAsDefault
                SetDefaultTerminalStripHeader()
            Case cstSetConnectionAsDefault
                SetDefaultConnection()
            Case cstSetCableindicatorAsDefault
                SetCableindicatorAsDefault()
            Case cstSetTerminalSymbolAsDefault
                SetTerminalSymbolAsDefault()
            ' GetRibbonTemplate in this class creates no item with this function call.
            Case "OpenEditableGraphicalObject"
                ' Opens the single selected block, or else grouping, in the editor form; the flag
                ' that follows keeps this item from being forced back into the selection
                ' afterwards.
                OpenSelectedThumbnail()
                OpeningObject = True
            ' These two strings match the items GetRibbonTemplate adds in its rotate section.
            Case "Rotate90Left"
                Rotate90Left()
            Case "Rotate90Right"
                Rotate90Right()
        End Select

        'Makes sure this last thumbnail is marked as selected, despite of the fact that
        'The main UI could be pointing on another thumbnail by reference; this deselects
        'The other thumbnail but re-selects this one
        If OpeningObject = False Then Selected = True

        'Reset dimension
        ParentThumbnailViewer.SetDimensions()

        ' Runs for every case, including strings that matched none of the cases above.
        CloseUserFunctionCall(RibbonItem.FunctionCall)
        'This is to set the zoom, no the respective fields operate at the time
        ParentThumbnailViewer.ParentLibraryEditor.ParentVeltaNoEditorForm.SetRibbon()
    End Sub

    ''' <summary>
    ''' Adds 90 to the object's angle through the Angle property with a Nothing argument; for
    ''' example 0 becomes 90 and a second click gives 180. This code does no wrapping, so 270 plus
    ''' 90 is written as 360 and any normalisation is left to the Angle property.
    ''' </summary>
    Private Sub Rotate90Left()
        ' Exits when the item wraps no graphical object, so neither the angle change nor the close
        ' call happens.
        If SourceGraphicalObject Is Nothing Then Exit Sub
        SourceGraphicalObject.Angle(Nothing) += 90
        CloseUserFunctionCall("Rotate90Left")
    End Sub

    ''' <summary>
    ''' Subtracts 90 the same way: 0 becomes -90 and a second click gives -180, again with no
    ''' wrapping in this code.
    ''' </summary>
    Private Sub Rotate90Right()
        If SourceGraphicalObject Is Nothing Then Exit Sub
        SourceGraphicalObject.Angle(Nothing) += -90
        CloseUserFunctionCall("Rotate90Left")
    End Sub

    ''' <summary>
    ''' Opens the object for editing only when the view is a library editor with an editor form; the
    ''' object comes from the editor form's single selection, trying a block first and then a
    ''' grouping.
    ''' </summary>
    Private Sub OpenSelectedThumbnail()
        Dim ParentLibraryEditor As VeltaNoLibraryEditor
        ParentLibraryEditor = TryCast(GetView, VeltaNoLibraryEditor)
        If ParentLibraryEditor Is Nothing Then Exit Sub

        Dim ParentEditorForm As VeltaNoEditorForm
        ParentEditorForm = ParentLibraryEditor.ParentVeltaNoEditorForm
        If ParentEditorForm Is Nothing Then Exit Sub

        Dim ParentGraphicalObject As VeltaNoGraphicalObject
        ParentGraphicalObject = GetSelectedGraphicalBlock()
        If ParentGraphicalObject Is Nothing Then ParentGraphicalObject = GetSelectedGraphicalGrouping()
        ' When the single selection is neither a block nor a grouping, the value passed here is
        ' Nothing.
        ParentLibraryEditor.ParentVeltaNoEditorForm.OpenSelectedEditableGraphicalObject(ParentGraphicalObject)
    End Sub

    ''' <summary>
    ''' Toggles the library's default terminal symbol: if another or no symbol is the default this
    ''' one takes its place, and if this very object already is the default it is cleared. For
    ''' example, with default A, a click on B gives B and a second click on B gives Nothing. Objects
    ''' of other types skip straight to the ribbon refresh.
    ''' </summary>
    Private Sub SetTerminalSymbolAsDefault()
        Dim CurrentTerminal As VeltaNoGraphicalTerminalJunction
        CurrentTerminal = TryCast(SourceVeltaNoObject, VeltaNoGraphicalTerminalJunction)
        If Not CurrentTerminal Is Nothing Then
            ' IsNot compares references, not the trimmed, upper-cased file paths GetRibbonTemplate
            ' uses for the pressed state.
            If ParentLibraryFolder.ParentLibrary.DefaultTerminalSymbol IsNot CurrentTerminal Then
                ParentLibraryFolder.ParentLibrary.DefaultTerminalSymbol = CurrentTerminal
            Else
                ParentLibraryFolder.ParentLibrary.DefaultTerminalSymbol = Nothing
            End If
        End If
        ' Runs whether or not the cast succeeded, so the ribbon is refreshed for every object
        ' type.
        GetView.ParentVeltaNoUI.SetRibbon()
    End Sub

    ''' <summary>
    ''' Toggles the library's default cable indicator. If the thumbnail is not a
    ''' VeltaNoCableIndicator, it only refreshes the ribbon.
    ''' </summary>
    Private Sub SetCableindicatorAsDefault()
        Dim CurrentCableIndicator As VeltaNoCableIndicator
        CurrentCableIndicator = TryCast(SourceVeltaNoObject, VeltaNoCableIndicator)
        If Not CurrentCableIndicator Is Nothing Then
            ' Same reference test and toggle as the terminal symbol: a second click on the current
            ' default clears it.
            If ParentLibraryFolder.ParentLibrary.DefaultCableIndicator IsNot CurrentCableIndicator Then
                ParentLibraryFolder.ParentLibrary.DefaultCableIndicator = CurrentCableIndicator
            Else
                ParentLibraryFolder.ParentLibrary.DefaultCableIndicator = Nothing
            End If
        End If
        GetView.ParentVeltaNoUI.SetRibbon()
    End Sub

    ''' <summary>
    ''' Toggles the library's default connection. If the thumbnail is not a VeltaNoConnection, it
    ''' only refreshes the ribbon.
    ''' </summary>
    Private Sub SetDefaultConnection()
        Dim CurrentConnection As VeltaNoConnection
        CurrentConnection = TryCast(SourceVeltaNoObject, VeltaNoConnection)
        If Not CurrentConnection Is Nothing Then
            ' Reference comparison; the pressed state in the connection tools tab is decided by
            ' file path instead.
            If ParentLibraryFolder.ParentLibrary.DefaultConnection IsNot CurrentConnection Then
                ParentLibraryFolder.ParentLibrary.DefaultConnection = CurrentConnection
            Else
                ParentLibraryFolder.ParentLibrary.DefaultConnection = Nothing
            End If
        End If
        GetView.ParentVeltaNoUI.SetRibbon()
    End Sub

    ''' <summary>
    ''' Toggles the library's default terminal strip header with the same pattern as the other
    ''' defaults: set when different, cleared when this instance already is the default, ribbon
    ''' refreshed in every case.
    ''' </summary>
    Private Sub SetDefaultTerminalStripHeader()
        Dim CurrentTerminalStripListHeader As VeltaNoTerminalStripListHeader
        CurrentTerminalStripListHeader = TryCast(SourceVeltaNoObject, VeltaNoTerminalStripListHeader)
        If Not CurrentTerminalStripListHeader Is Nothing Then
            If ParentLibraryFolder.ParentLibrary.DefaultTerminalStripHeader IsNot CurrentTerminalStripListHeader Then
                ParentLibraryFolder.ParentLibrary.DefaultTerminalStripHeader = CurrentTerminalStripListHeader
            Else
                ParentLibraryFolder.ParentLibrary.DefaultTerminalStripHeader = Nothing
            End If
        End If
        GetView.ParentVeltaNoUI.SetRibbon()
    End Sub


    ''' <summary>
    ''' Builds the ribbon shown while this thumbnail is selected. Order matters: the active view's
    ''' template and the object's own template are merged in first, and every later GetOrCreate call
    ''' finds or extends what they produced, then removes, moves or adds sections. A passed template
    ''' is extended; Nothing starts a new one.
    ''' </summary>
    Public Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate Implements IVeltaNoMenuCaller.GetRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        End If

        Dim CurrentLibraryFolder As VeltaNoLibraryFolder
        CurrentLibraryFolder = ParentLibraryFolder
        If CurrentLibraryFolder IsNot Nothing Then
            Dim CurrentParentEditorForm As VeltaNoEditorForm
            ' Reaches the editor form through the library's own view, then takes whichever view is
            ' active in its view tray; if any step gives Nothing the view's items are left out.
            CurrentParentEditorForm = TryCast(CurrentLibraryFolder.ParentLibrary.GetView.ParentVeltaNoUI, VeltaNoEditorForm)
            If CurrentParentEditorForm IsNot Nothing Then
                Dim ParentView As VeltaNoView = CurrentParentEditorForm.MainEditorContainer.ViewTray.ActiveView
                If ParentView IsNot Nothing Then
                    UIMenuAndRibbonTemplate = ParentView.GetRibbonTemplate(UIMenuAndRibbonTemplate)
                End If
            End If
        End If

        ' Called in every case, so the wrapped object must be set; it adds the object's own items
        ' before the reshaping below.
        UIMenuAndRibbonTemplate = SourceVeltaNoObject.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        Dim CurrentHomeTab As VeltaNoRibbonTab

        'First tab
        'Work object functions must be removed on this toolbar
        CurrentHomeTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        Dim WorkObjectFunctionsSection As VeltaNoRibbonTabSection
        ' GetOrCreate followed by Remove means the section is absent afterwards whether or not it
        ' existed before, because a missing one is created only to be dropped.
        WorkObjectFunctionsSection = CurrentHomeTab.GetOrCreateSection("Work object functions", "")
        CurrentHomeTab.Sections.Remove(WorkObjectFunctionsSection)

        'Move the display tab to the left
        Dim DisplaySection As VeltaNoRibbonTabSection
        DisplaySection = CurrentHomeTab.GetOrCreateSection("Display", "")
        CurrentHomeTab.Sections.Remove(DisplaySection)
        ' Removing and reinserting at index zero puts Display first on Home; if Display did not
        ' exist it is created empty and still placed first.
        CurrentHomeTab.Sections.Insert(0, DisplaySection)

        'Third tab
        'Create/Add tab must be destroyed
        Dim ThirdTab As VeltaNoRibbonTab
        ThirdTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
        ' Same create-then-remove pattern at tab level: the Create/Add tab never survives into the
        ' result.
        UIMenuAndRibbonTemplate.Tabs.Remove(ThirdTab)

        'Fourth tab
        'Add custom functions in order to create thumbnail sizes
        Dim CategoryTab As VeltaNoRibbonTab
        ' Returns the Home tab again, so the size, rotate, terminal symbol, multi-phase and
        ' terminal strip sections all land on Home; only the connection tools get their own tab.
        CategoryTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")

        'Add the reset objects
        Dim ThumbnailsSizesSection As VeltaNoRibbonTabSection
        ThumbnailsSizesSection = CategoryTab.GetOrCreateSection("Thumbnail sizes", "")

        Dim SmallThumbnailItem As VeltaNoRibbonItem
        Dim MediumThumbnailItem As VeltaNoRibbonItem
        Dim LargeThumbnailItem As VeltaNoRibbonItem
        ' Each size item names this item as caller and one of the size constants as its function
        ' call, so a click comes back to ExecuteFunctionCall.
        SmallThumbnailItem = ThumbnailsSizesSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultipleControlClass, _
                                                          True, _
                                                          "SmallThumbnail", _
                                                          VeltaNoRibbonItem.Sizes.LargeTextAndIcon, _
                                                          "Small thumbnail", _
                                                          Me, _
                                                          cstMakeSmallThumbnail, _
                                                          True, _
                                                          False, _
                                                          Nothing, _
                                                          False, _
                                                          "")

        MediumThumbnailItem = ThumbnailsSizesSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultipleControlClass, _
                                                                  True, _
                                                                  "MediumThumbnail", _
                                                                  VeltaNoRibbonItem.Sizes.LargeTextAndIcon, _
                                                                  "Medium thumbnail", _
                                                                  Me, _
                                                                  cstMakeMediumThumbnail, _
                                                                  True, _
                                                                  False, _
                                                                  Nothing, _
                                                                  False, _
                                                                  "")
        LargeThumbnailItem = ThumbnailsSizesSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultipleControlClass, _
                                                                  True, _
                                                                  "LargeThumbnail", _
                                                                  VeltaNoRibbonItem.Sizes.LargeTextAndIcon, _
                                                                  "Large thumbnail", _
                                                                  Me, _
                                                                  cstMakeLargeThumbnail, _
                                                                  True, _
                                                                  False, _
                                                                  Nothing, _
                                                                  False, _
                                                                  "")
        ' Presses the item for the current size; ParentLibraryFolder is passed unchecked because
        ' SetCurrentSizeItem returns early on Nothing.
        SetCurrentSizeItem(ParentLibraryFolder, Thumbnail, SmallThumbnailItem, MediumThumbnailItem, LargeThumbnailItem)

        ' The thumbnail's own rotate calls (see ExecuteFunctionCall).
        Dim ThumbnailRotateSection As VeltaNoRibbonTabSection = CategoryTab.GetOrCreateSection("Rotate thumbnail", "")
        ' Only eight arguments here, so the rest take GetorCreateRibbonItem's defaults; the
        ' function-call strings must match the literal cases in ExecuteFunctionCall.
        ThumbnailRotateSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultipleControlClass, True, "Flip90Left", VeltaNoRibbonItem.Sizes.Normal, "Rotate 90 left", Me, "Rotate90Left", True)
        ThumbnailRotateSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultipleControlClass, True, "Flip90Right", VeltaNoRibbonItem.Sizes.Normal, "Rotate 90 right", Me, "Rotate90Right", True)

        ' The connection tools tab depends on the class name hierarchy. The multi-phase section
        ' below depends on the object being a VeltaNoConnection. The two tests are separate.
        If SourceGraphicalObject.Class.IsSubClassOf("Connection", True) Then
            Dim ConnectionsToolsTab As VeltaNoRibbonTab
            ' Unlike the other additions, this goes on a separate tab, created if needed.
            ConnectionsToolsTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Connection tools")
            Dim DefaultConnectionSection As VeltaNoRibbonTabSection
            DefaultConnectionSection = ConnectionsToolsTab.GetOrCreateSection("Default Connection", "")
            Dim DefaultConnectionItem As VeltaNoRibbonItem
            DefaultConnectionItem = DefaultConnectionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultipleControlClass, _
                                                              True, _
                                                              "DefaultConnection", _
                                                              VeltaNoRibbonItem.Sizes.LargeTextAndIcon, _
                                                              "Default connection", _
                                                              Me, _
                                                              cstSetConnectionAsDefault, _
                                                              True, _
                                                              True, _
                                                              Nothing, _
                                                              False, _
                                                              "")
            ' The pressed state compares file paths after Trim and ToUpper, so paths that differ
            ' only in letter case or surrounding spaces count as the same default; AndAlso keeps
            ' the default's path from being read when no default is set.
            If Not ParentLibraryFolder.ParentLibrary.DefaultConnection Is Nothing AndAlso _
                    SourceGraphicalObject.FilePath.Trim.ToUpper = ParentLibraryFolder.ParentLibrary.DefaultConnection.FilePath.Trim.ToUpper Then
                'Default connection selected
                DefaultConnectionItem.Status = VeltaNoRibbonItem.Statuses.ContainedDown
            End If
        End If

        ' Decided by class-name hierarchy, like the connection test above, but the section is
        ' placed on the Home tab.
        If SourceGraphicalObject.Class.IsSubClassOf("Graphical terminal junction", True) Then
            Dim DefaultTerminalSymbolSection As VeltaNoRibbonTabSection
            DefaultTerminalSymbolSection = CategoryTab.GetOrCreateSection("Default Terminal symbol", "")
            Dim DefaultTerminalSymbolItem As VeltaNoRibbonItem
            DefaultTerminalSymbolItem = DefaultTerminalSymbolSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultipleControlClass, _
                                                                               True, _
                                                                               "DefaultTerminalSymbol", _
                                                                               VeltaNoRibbonItem.Sizes.LargeTextAndIcon, _
                                                                               "Default terminal symbol", _
                                                                               Me, _
                                                                               cstSetTerminalSymbolAsDefault, _
                                                                               True, _
                                                                               True, _
                                                                               Nothing, _
                                                                               False, _
                                                                               "")
            ' Same path rule as for the default connection: trimmed, case-insensitive equality,
            ' checked only when a default exists.
            If Not ParentLibraryFolder.ParentLibrary.DefaultTerminalSymbol Is Nothing AndAlso _
                    SourceGraphicalObject.FilePath.Trim.ToUpper = ParentLibraryFolder.ParentLibrary.DefaultTerminalSymbol.FilePath.Trim.ToUpper Then
                'Default terminal symbol selected
                DefaultTerminalSymbolItem.Status = VeltaNoRibbonItem.Statuses.ContainedDown
            End If
        End If

        ' A type test on the wrapped object rather than a class-name test, so it can differ from
        ' the connection tools test above.
        If Me.ThumbnailConnectionObject IsNot Nothing Then
            'Modify the phase lines section
            Dim MultiPhaseSection As VeltaNoRibbonTabSection
            MultiPhaseSection = CategoryTab.GetOrCreateSection("Multi-phase", "")
            ' With four large items and at most two per column, the section lays them out as two
            ' columns of two.
            MultiPhaseSection.MaxLargeItemsPerColumn = 2

            Dim _1PhaseItem As VeltaNoRibbonItem
            Dim _2PhaseItem As VeltaNoRibbonItem
            Dim _3PhaseItem As VeltaNoRibbonItem
            Dim _4PhaseItem As VeltaNoRibbonItem

            ' The phase items name the view as caller, so their clicks go to the library editor,
            ' not to ExecuteFunctionCall here. DirectCast throws InvalidCastException if the view
            ' does not implement IVeltaNoMenuCaller.
            _1PhaseItem = MultiPhaseSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultipleControlClass, _
                                                                True, _
                                                                "_1PhaseConnection", _
                                                                VeltaNoRibbonItem.Sizes.LargeTextAndIcon, _
                                                                "One phase", _
                                                                DirectCast(GetView, IVeltaNoMenuCaller), _
                                                                "OnePhaseConnection", _
                                                                False, _
                                                                True, _
                                                                Nothing, _
                                                                False, _
                                                                "")
            _2PhaseItem = MultiPhaseSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultipleControlClass, _
                                                                   True, _
                                                                   "_2PhaseConnection", _
                                                                   VeltaNoRibbonItem.Sizes.LargeTextAndIcon, _
                                                                   "Two phase", _
                                                                   DirectCast(GetView, IVeltaNoMenuCaller), _
                                                                   "TwoPhaseConnection", _
                                                                   False, _
                                                                   True, _
                                                                   Nothing, _
                                                                   False, _
                                                                   "")
            _3PhaseItem = MultiPhaseSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultipleControlClass, _
                                                                  True, _
                                                                  "_3PhaseConnection", _
                                                                  VeltaNoRibbonItem.Sizes.LargeTextAndIcon, _
                                                                  "Three phase", _
                                                                  DirectCast(GetView, IVeltaNoMenuCaller), _
                                                                  "ThreePhaseConnection", _
                                                                  False, _
                                                                  True, _
                                                                  Nothing, _
                                                                  False, _
                                                                  "")
            _4PhaseItem = MultiPhaseSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultipleControlClass, _
                                                                  True, _
                                                                  "_4PhaseConnection", _
                                                                  VeltaNoRibbonItem.Sizes.LargeTextAndIcon, _
                                                                  "Four phase", _
                                                                  DirectCast(GetView, IVeltaNoMenuCaller), _
                                                                  "FourPhaseConnection", _
                                                                  False, _
                                                                  True, _
                                                                  Nothing, _
                                                                  False, _
                                                                  "")

            ' The library editor keeps the chosen phase item across rebuilds. When one is stored
            ' it replaces the freshly created item, so its status survives; otherwise this is the
            ' first build, and the one-phase item is stored and shown pressed, making one phase
            ' the starting state.
            If ParentLibraryFolder.ParentLibrary.ParentLibraryEditor.MultiPhaseItem IsNot Nothing Then
                'Replace the ribbon item so that the sender gets the status
                MultiPhaseSection.ReplaceRibbonItem(ParentLibraryFolder.ParentLibrary.ParentLibraryEditor.MultiPhaseItem)
            Else
                ParentLibraryFolder.ParentLibrary.ParentLibraryEditor.MultiPhaseItem = _1PhaseItem
                _1PhaseItem.Status = VeltaNoRibbonItem.Statuses.ContainedDown
            End If
        End If

        ' Requires the wrapped object to be a terminal strip list header and exactly one selected
        ' item in the parent UI; And evaluates both sides, so the selection count is read even for
        ' other objects.
        If IsSelectedObjectTerminalStripHeader() And GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count = 1 Then
            Dim TerminalStripListHeader As VeltaNoTerminalStripListHeader
            TerminalStripListHeader = TryCast(SourceGraphicalObject, VeltaNoTerminalStripListHeader)

            'Define other toolbar changes for the symbol
            CategoryTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")

            Dim TerminalStripListSection As VeltaNoRibbonTabSection
            TerminalStripListSection = CategoryTab.GetOrCreateSection("Terminal strip tools", "")

            Dim SetTerminalstripHeaderAsDefaultSectionitem As VeltaNoRibbonItem
            ' Names this item as caller, so a click comes back to ExecuteFunctionCall as the
            ' terminal strip header toggle.
            SetTerminalstripHeaderAsDefaultSectionitem = TerminalStripListSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultipleControlClass, _
                                                                                 True, _
                                                                                 "DefaultTerminalStripLayout", _
                                                                                 VeltaNoRibbonItem.Sizes.LargeTextAndIcon, _
                                                                                 "Set terminal strip header as default", _
                                                                                 Me, _
                                                                                 cstSetTerminalstripHeaderAsDefault, _
                                                                                 True, _
                                                                                 False, _
                                                                                 Nothing, _
                                                                                 False, _
                                                                                 "")
            'Set up the default to if needed
            If Not ParentLibraryFolder.ParentLibrary.DefaultTerminalStripHeader Is Nothing AndAlso _
                    TerminalStripListHeader.FilePath.Trim.ToUpper = ParentLibraryFolder.ParentLibrary.DefaultTerminalStripHeader.FilePath.Trim.ToUpper Then
                'Default terminal style selected
                SetTerminalstripHeaderAsDefaultSectionitem.Status = VeltaNoRibbonItem.Statuses.ContainedDown
            Else
                ' Unlike the other default items, the non-default case is set explicitly, to
                ' NotContainedNoIcon.
                SetTerminalstripHeaderAsDefaultSectionitem.Status = VeltaNoRibbonItem.Statuses.NotContainedNoIcon
            End If
        End If

        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' True when the library editor's form exists and its single selected item wraps a block or a
    ''' grouping. It consults the editor form's selection, not this item, so it can answer for
    ''' another selected thumbnail. GetView is expected to be a VeltaNoLibraryEditor, as its
    ''' ParentVeltaNoEditorForm is read straight after the cast.
    ''' </summary>
    Public Function IsSelectedItemEditable() As Boolean
        Dim CurrentLibraryEditor As VeltaNoLibraryEditor
        CurrentLibraryEditor = TryCast(GetView, VeltaNoLibraryEditor)
        Dim CurrentEditorForm As VeltaNoEditorForm
        CurrentEditorForm = CurrentLibraryEditor.ParentVeltaNoEditorForm
        If CurrentEditorForm Is Nothing Then
            Return False
        End If

        ' And evaluates both lookups even when the first already found a block.
        If GetSelectedGraphicalBlock() Is Nothing And GetSelectedGraphicalGrouping() Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' True only when a single selected item wraps a VeltaNoGraphicalBlock.
    ''' </summary>
    Public Function IsSelectedItemBlock() As Boolean
        Dim CurrentLibraryEditor As VeltaNoLibraryEditor
        CurrentLibraryEditor = TryCast(GetView, VeltaNoLibraryEditor)
        Dim CurrentEditorForm As VeltaNoEditorForm
        CurrentEditorForm = CurrentLibraryEditor.ParentVeltaNoEditorForm
        If CurrentEditorForm Is Nothing Then
            Return False
        End If

        ' More than one selected item gives False here; zero selected also ends as False, since
        ' GetSelectedGraphicalBlock returns Nothing unless the count is exactly one.
        If CurrentEditorForm.SelectedVeltaNoUIItems.Count > 1 Then Return False
        'Get the symbol from the selected item if the class is block
        If GetSelectedGraphicalBlock() Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    '''  Obtains the graphical block corresponding to the current selection in the thumbnail viewer.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSelectedGraphicalBlock() As VeltaNoGraphicalBlock
        ' Looks at the editor form's selection: it needs exactly one selected item, that item must
        ' be a thumbnail viewer item, and its wrapped object must cast to VeltaNoGraphicalBlock;
        ' any failure yields Nothing.
        Dim CurrentLibraryEditor As VeltaNoLibraryEditor
        CurrentLibraryEditor = TryCast(GetView, VeltaNoLibraryEditor)
        Dim CurrentEditorForm As VeltaNoEditorForm
        CurrentEditorForm = CurrentLibraryEditor.ParentVeltaNoEditorForm
        If CurrentEditorForm Is Nothing Then
            Return Nothing
        End If

        If CurrentEditorForm.SelectedVeltaNoUIItems.Count <> 1 Then Return Nothing

        Dim SelectedThumbnailViewerItem As VeltaNoThumbnailViewerItem
        ' With the count fixed at one, index zero is the only selected item.
        SelectedThumbnailViewerItem = TryCast(CurrentEditorForm.SelectedVeltaNoUIItems.InnerList(0), VeltaNoThumbnailViewerItem)
        If SelectedThumbnailViewerItem Is Nothing Then Return Nothing

        'Get the symbol from the selected item if the class is symbol
        Dim SelectedSymbol As VeltaNoGraphicalBlock
        SelectedSymbol = TryCast(SelectedThumbnailViewerItem.SourceVeltaNoObject, VeltaNoGraphicalBlock)
        ' Returns the cast result; an object of another type gives Nothing either way.
        If Not SelectedSymbol Is Nothing Then Return SelectedSymbol
        Return Nothing
    End Function

    ''' <summary>
    '''  Obtains the graphical grouping corresponding to the current selection in the thumbnail viewer.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSelectedGraphicalGrouping() As VeltaNoGraphicalGrouping
        ' Same steps as GetSelectedGraphicalBlock with VeltaNoGraphicalGrouping as the target
        ' type; OpenSelectedThumbnail tries it only after the block lookup gives Nothing.
        Dim CurrentLibraryEditor As VeltaNoLibraryEditor
        CurrentLibraryEditor = TryCast(GetView, VeltaNoLibraryEditor)
        Dim CurrentEditorForm As VeltaNoEditorForm
        CurrentEditorForm = CurrentLibraryEditor.ParentVeltaNoEditorForm
        If CurrentEditorForm Is Nothing Then
            Return Nothing
        End If

        If CurrentEditorForm.SelectedVeltaNoUIItems.Count <> 1 Then Return Nothing

        Dim SelectedThumbnailViewerItem As VeltaNoThumbnailViewerItem
        SelectedThumbnailViewerItem = TryCast(CurrentEditorForm.SelectedVeltaNoUIItems.InnerList(0), VeltaNoThumbnailViewerItem)
        If SelectedThumbnailViewerItem Is Nothing Then Return Nothing

        'Get the symbol from the selected item if the class is symbol
        Dim SelectedSymbol As VeltaNoGraphicalGrouping
        SelectedSymbol = TryCast(SelectedThumbnailViewerItem.SourceVeltaNoObject, VeltaNoGraphicalGrouping)
        If Not SelectedSymbol Is Nothing Then Return SelectedSymbol
        Return Nothing
    End Function


    ''' <summary>
    ''' Tests this item's own wrapped object, not the UI selection, for being a
    ''' VeltaNoTerminalStripListHeader; a Nothing object casts to Nothing and gives False, and any
    ''' exception inside is caught and also ends in False.
    ''' </summary>
    Private Function IsSelectedObjectTerminalStripHeader() As Boolean
        Try
            Dim ParentSelectedItem As VeltaNoTerminalStripListHeader
            ParentSelectedItem = TryCast(SourceGraphicalObject, VeltaNoTerminalStripListHeader)

            If Not ParentSelectedItem Is Nothing Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Marks which of the three size items is pressed from the folder's record of the thumbnail's
    ''' size; any other answer disables all three, and with no folder the items are left as created.
    ''' </summary>
    Private Sub SetCurrentSizeItem(ByVal CurrentLibraryFolder As VeltaNoLibraryFolder, ByVal SelectedThumbnail As VeltaNoGraphicalObject, _
                                   ByVal SmallSizeRibbonItem As VeltaNoRibbonItem, ByVal MediumSizeRibbonItem As VeltaNoRibbonItem, _
                                   ByVal LargeSizeRibbonItem As VeltaNoRibbonItem)
        If CurrentLibraryFolder Is Nothing Then Exit Sub

        ' Only one item is set to ContainedDown; the other two keep the status they were created
        ' with.
        Select Case CurrentLibraryFolder.GetThumbnailSize(SelectedThumbnail)
            Case VeltaNoLibraryFolder.ThumbnailSizes.SmallThumbnail
                SmallSizeRibbonItem.Status = VeltaNoRibbonItem.Statuses.ContainedDown
            Case VeltaNoLibraryFolder.ThumbnailSizes.MediumThumbnail
                MediumSizeRibbonItem.Status = VeltaNoRibbonItem.Statuses.ContainedDown
            Case VeltaNoLibraryFolder.ThumbnailSizes.LargeThumbnail
                LargeSizeRibbonItem.Status = VeltaNoRibbonItem.Statuses.ContainedDown
            Case Else
                SmallSizeRibbonItem.Enabled = False
                MediumSizeRibbonItem.Enabled = False
                LargeSizeRibbonItem.Enabled = False
        End Select

    End Sub

    ''' <summary>
    ''' Delegates to the session and returns its result; ExecuteFunctionCall ignores that result.
    ''' </summary>
    Public Function InitialiseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal SuspendRefresh As Boolean = False) As Boolean Implements IVeltaNoMenuCaller.InitialiseUserFunctionCall
        Return VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall(FunctionCall, SuspendRefresh)
    End Function
#End Region

#End Region
End Class
