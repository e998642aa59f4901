' Overrides the behaviour of the main editor form: which ribbon toggles set the session's snap
' mode, how the form returns to idle, when it repaints, how views are opened from the selection,
' an object or a file, and how the open-view layout of a work object is saved to and restored from
' a text state. Most methods work on the main view and on the view tray's tabs in
' MainEditorContainer, treating the main view first and then each tab or the active tab. They
' share session state such as SuspendRefresh, DefaultSnapStatus and LastCreatedObject.
' GetUIStatsForWorkObject writes the state string that SetUIStatsForWorkObject later parses, so
' the two must keep the same line and ';' layout.
Imports WW
Imports System.Drawing.Drawing2D
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
Imports RalraRia


Partial Public Class VeltaNoEditorForm
    Inherits VeltaNoForm
    Implements IVeltaNoMainEditor


#Region "Private Methods"


    ''' <summary>
    ''' Turns the two snap ribbon toggles into the session's default snap status; the grid toggle
    ''' wins over the sub-grid toggle when both are selected, and neither selected gives Inactive.
    ''' </summary>
    Private Sub SetDefaultSnapStatus()
        ' Nothing is changed until both ribbon items exist.
        If GraphicalDisplaySnapOrUnsnapToGridRibbonItem Is Nothing Or GraphicalDisplaySnapOrUnSnapToSubGridRibbonItem Is Nothing Then
            Exit Sub
        End If
        Select Case True
            Case GraphicalDisplaySnapOrUnsnapToGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Selected
                VeltaNoGlobalStuff.Session.DefaultSnapStatus = VeltaNoGraphicalElement.GridSnapStatuses.GridSnap
            Case GraphicalDisplaySnapOrUnSnapToSubGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Selected
                VeltaNoGlobalStuff.Session.DefaultSnapStatus = VeltaNoGraphicalElement.GridSnapStatuses.SubGridSnap
            Case Else
                VeltaNoGlobalStuff.Session.DefaultSnapStatus = VeltaNoGraphicalElement.GridSnapStatuses.Inactive
        End Select
    End Sub


    ''' <summary>
    ''' Sets the sub-grid toggle back to Idle, so showing the grid and showing the sub-grid are
    ''' never both selected on the ribbon. It then ends the user function call and repaints.
    ''' </summary>
    Private Sub ShowOrHideGrid(ByVal RibbonItem As VeltaNoRibbonItem)
        GraphicalDisplayShowOrHideSubGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Idle
        VeltaNoGlobalStuff.Session.CloseUserFunctionCall(RibbonItem.FunctionCall)
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Mirror of ShowOrHideGrid: sets the grid toggle back to Idle so that only the sub-grid toggle
    ''' stays selected.
    ''' </summary>
    Private Sub ShowOrHideSubGrid(ByVal RibbonItem As VeltaNoRibbonItem)
        GraphicalDisplayShowOrHideGridRibbonItem.Status = VeltaNoRibbonItem.Statuses.Idle
        VeltaNoGlobalStuff.Session.CloseUserFunctionCall(RibbonItem.FunctionCall)
        Me.Refresh()
    End Sub


    Private Sub CheckForViewFunctions(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem)
        If ActiveView Is MainView Then
            Exit Sub
        End If
        Select Case RibbonItem.FunctionCall
            Case cstCreateLineSegment
            Case cstCreateRectangle
            Case cstCreateCircleDiameter
            Case cstCreateCircleRadius
            Case cstCreatePolyline
            Case cstCreateSpline
            Case cstCreateArc
            Case cstCreateEllipse
            Case cstCreateText
            Case cstCreateCrossRef
            Case cstCreateImage
            Case Else
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' Zooms the main view first, then the view of the active tab if there is one, and ends the
    ''' call under the "Zoom all" name.
    ''' </summary>
    Protected Overrides Sub ZoomAll()
        MainView.GraphicalDisplayZoomAll()
        If MainEditorContainer.ViewTray.ActiveView IsNot Nothing Then
            MainEditorContainer.ViewTray.ActiveView.GraphicalDisplayZoomAll(True)
        End If
        VeltaNoGlobalStuff.Session.CloseUserFunctionCall("Zoom all")
    End Sub

    ''' <summary>
    ''' Both the main view and the active tab view get the same zoom-window request from the ribbon
    ''' item.
    ''' </summary>
    Protected Overrides Sub ZoomWindow(ByVal RibbonItem As VeltaNoRibbonItem)
        MainView.GraphicalDisplay.SetZoomWindow(RibbonItem)
        If MainEditorContainer.ViewTray.ActiveView IsNot Nothing Then
            MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.SetZoomWindow(RibbonItem)
        End If
    End Sub

    ''' <summary>
    ''' The base reset runs first. The current idle function is ended in the active view only when
    ''' the caller asks for it, and idle functions are reset in every open tab.
    ''' </summary>
    Public Overrides Sub SetToIdle(Optional ByVal SelectActiveTab As Boolean = True, Optional ByVal CloseGraphicalEditorUserFunctionCallRequired As Boolean = True)
        MyBase.SetToIdle(SelectActiveTab)
        Try
            ' An empty name means no idle function is running, so there is nothing to end.
            Dim CurrentIdleFunction As String = FormRibbon.CurrentIdleFunction
            If CurrentIdleFunction <> "" Then
                FormRibbon.ResetIdleFunctions()
                Dim CurrentView = TryCast(ActiveView, VeltaNoView)
                If CurrentView IsNot Nothing AndAlso CloseGraphicalEditorUserFunctionCallRequired Then
                    CurrentView.GraphicalDisplay.CloseGraphicalEditorUserFunctionCall(CurrentIdleFunction)
                End If
            End If
            For Each CurrentTab In MainEditorContainer.ViewTray.ViewTabTray.Tabs
                CurrentTab.View.GraphicalDisplay.ResetAllIdleFunctions()
            Next
            ' Clears every pending link, insertion, split and construction-point drag, so the next
            ' mouse action starts without any leftover operation.
            GraphicalBlockToLink = Nothing
            TextObjectToLink = Nothing
            LayoutInstancesToLink = Nothing

            If SymbolsOnAxisItem IsNot Nothing Then
                SymbolsOnAxisItem.Status = VeltaNoRibbonItem.Statuses.Idle
            End If

            MainEditorContainer.LibraryEditor.ThumbnailLocked = False
            MainEditorContainer.LibraryEditor.InvalidateThumbnailViewers()

            GraphicalObjectsToImplement.Clear()
            LayoutBeingInserted = Nothing
            RailBeingInserted = Nothing
            ElementsToLayout = Nothing
            ListBlockToSplit = Nothing
            VeltaNoStretchableLayoutInstance.Point1BeingMoved = False
            VeltaNoGlobalStuff.Session.ListViewBeingInserted = Nothing
            VeltaNoConstructionPoint.MouseCapturedConstructionPoint = Nothing
            VeltaNoConstructionPoint.DrawObjectFromMovedConstructionPoint = False
            VeltaNoConstructionPoint.ConstructionPointMouseDelta = New Point
        Catch ex As Exception

        End Try
        ' The root of the active tab is reselected. When that tab shows a graphical display with a
        ' main element, its root graphical editor item is selected; otherwise the root row of its
        ' tree is selected.
        If SelectActiveTab Then
            Try
                If MainEditorContainer.ViewTray.ActiveView IsNot Nothing AndAlso MainEditorContainer.ViewTray.ActiveView.TreeView.RootRow.SourceVeltaNoObject IsNot Nothing Then
                    If Not (MainEditorContainer.ViewTray.ActiveView.GraphicalDisplayShown AndAlso MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.MainVeltaNoGraphicalElement IsNot Nothing) Then
                        MainEditorContainer.ViewTray.ActiveView.TreeView.RootRow.Selected = True
                    Else
                        MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.RootGraphicalEditorItem.Selected = True
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns without repainting while a threaded process runs, while the session suspends refresh
    ''' (as SetUIStatsForWorkObject does), or while the form is hidden.
    ''' </summary>
    Public Overrides Sub Refresh()
        If VeltaNoThreadingProcess.ThreadingInProcess Then
            Exit Sub
        End If
        If VeltaNoGlobalStuff.Session.SuspendRefresh Then
            Exit Sub
        End If
        If Not Visible Then
            Exit Sub
        End If
        MyBase.Refresh()

        If FormRibbon IsNot Nothing Then
            FormRibbon.Invalidate()
        End If
        MainEditorContainer.Refresh()

        ' Undo/redo statuses and the dark screen are updated after every repaint, so they follow
        ' any change made since the last one.
        SetUndoRedoStatuses(FormRibbon.RibbonTemplate)
        SetDarkScreenSizeAndTextIfNeeded()
    End Sub

    ''' <summary>
    ''' Sizes the dark screen only while the "DefineKeyBoardShortCut" ribbon item is selected, and
    ''' hides it otherwise.
    ''' </summary>
    Public Sub SetDarkScreenSizeAndTextIfNeeded()
        If DarkScreen IsNot Nothing AndAlso FormRibbon IsNot Nothing Then
            If FormRibbon.RibbonTemplate IsNot Nothing Then
                Dim DefineKeyBoardShortCutRibbonItem = FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("DefineKeyBoardShortCut")
                If DefineKeyBoardShortCutRibbonItem IsNot Nothing AndAlso DefineKeyBoardShortCutRibbonItem.Status = VeltaNoRibbonItem.Statuses.Selected Then
                    If Not MainEditorContainer.LowerSplitContainer.Panel2Collapsed Then
                        ' With the lower panel shown, the width is the sum of the parts. For
                        ' example, a 20 button width, a 300 main view, an 800 view tray and a 4
                        ' splitter give 1124.
                        DarkScreen.Width = MainEditorContainer.PanelCollapseButtonWidth + MainView.Width + MainEditorContainer.ViewTray.Width + MainEditorContainer.TopSplitContainer.SplitterWidth
                    Else
                        ' With the lower panel collapsed, the width is the form width minus two
                        ' button widths and one splitter. For example, 1200 - (2*20 + 4) = 1156.
                        DarkScreen.Width = Me.Width - (2 * MainEditorContainer.PanelCollapseButtonWidth + MainEditorContainer.TopSplitContainer.SplitterWidth)
                    End If
                Else
                    DarkScreen.Visible = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens one view for each selected UI item that has a source object and returns the last view
    ''' added, or Nothing when no view is added.
    ''' </summary>
    Private Overloads Function OpenView() As IVeltaNoView
        Dim LastAddedView As VeltaNoView = Nothing
        Dim ListObjectsToShow As New List(Of Object)
        For Each CurrentUIItem In SelectedVeltaNoUIItems.InnerList
            If CurrentUIItem.SourceVeltaNoObject IsNot Nothing Then
                Dim CurrentGridRow = TryCast(CurrentUIItem, VeltaNoGridRow)
                If CurrentGridRow IsNot Nothing Then
                    ' A grid row is kept as the row itself so the view can be built from it; every
                    ' other item is replaced by its source object.
                    ListObjectsToShow.Add(CurrentGridRow)
                Else
                    ListObjectsToShow.Add(CurrentUIItem.SourceVeltaNoObject)
                End If

            End If
        Next
        For Each CurrentSourceObject In ListObjectsToShow
            Dim CurrentGridRow = TryCast(CurrentSourceObject, VeltaNoGridRow)
            Dim CurrentFunctionCall = TryCast(CurrentSourceObject, VeltaNoGraphicalObject)
            Dim CurrentLibrary = TryCast(CurrentSourceObject, VeltaNoLibrary)
            Dim CurrentLayoutRepresentation = TryCast(CurrentSourceObject, VeltaNoLayoutRepresentation)
            Dim CurrentLayoutInstance = TryCast(CurrentSourceObject, VeltaNoLayoutInstance)
            ' The first matching case decides. A layout instance opens the element it is an
            ' instance of, and a layout representation opens only when it represents something. An
            ' object that matches none of the cases is skipped.
            Select Case True
                Case CurrentLayoutInstance IsNot Nothing
                    LastAddedView = MainEditorContainer.ViewTray.AddView(CurrentLayoutInstance.InstanceOf)
                Case CurrentGridRow IsNot Nothing
                    LastAddedView = MainEditorContainer.ViewTray.AddView(CurrentGridRow)
                Case CurrentLayoutRepresentation IsNot Nothing AndAlso CurrentLayoutRepresentation.RepresentationOf IsNot Nothing
                    LastAddedView = MainEditorContainer.ViewTray.AddView(CType(CurrentLayoutRepresentation.RepresentationOf, VeltaNoGraphicalElement))
                Case CurrentFunctionCall IsNot Nothing
                    LastAddedView = MainEditorContainer.ViewTray.AddView(CurrentFunctionCall)
            End Select
        Next

        Return LastAddedView
    End Function


    ''' <summary>
    ''' The base selection runs first. The main view's graphical display is then pointed at an
    ''' object derived from the selection, library object cells are updated, and any tab already
    ''' open for a selected main-tree row is brought to the front.
    ''' </summary>
    Public Overrides Sub AddToSelectedItems(Item As ElviNo.VeltaNoInterfaces.IVeltaNoUIItem, Optional ByVal SkipSetRibbon As Boolean = False, Optional ByVal DontClearSelection As Boolean = False,
                                            Optional ByVal FromMultiSelection As Boolean = False)
        'set selected library or view in option panel
        If MainEditorContainer Is Nothing Then
            ' The form can receive a selection before its container exists; in that case nothing
            ' is done.
            Exit Sub
        End If
        MyBase.AddToSelectedItems(Item, SkipSetRibbon, DontClearSelection, FromMultiSelection)

        If Not SkipSetRibbon Then
            If MainEditorContainer.LibraryEditor.CurrentLibrary IsNot Nothing Then
                MainEditorContainer.LibraryEditor.SetLibrary(Item.SourceVeltaNoObject)
            End If
            ' Only items that are not in the main view, and are not thumbnail items, change what
            ' the main view's graphical display shows.
            If MainView IsNot Nothing AndAlso Item.GetView IsNot MainView Then
                Dim CurrentThumbnailViewerItem = TryCast(Item, VeltaNoThumbnailViewerItem)
                If CurrentThumbnailViewerItem Is Nothing And Item.SourceVeltaNoObject IsNot Nothing Then
                    Dim CurrentBlock = TryCast(Item.SourceVeltaNoObject, VeltaNoWorkBlock)
                    Dim CurrentWorkObject = TryCast(Item.SourceVeltaNoObject, VeltaNoWorkObject)
                    Dim CurrentGraphicalElement = TryCast(Item.SourceVeltaNoObject, VeltaNoGraphicalElement)
                    Dim CurrentLayoutInstance = TryCast(Item.SourceVeltaNoObject, VeltaNoLayoutInstance)
                    Dim CurrentGraphicalTerminalJunction = TryCast(Item.SourceVeltaNoObject, VeltaNoGraphicalTerminalJunction)
                    Dim CurrentGraphicalGrouping = TryCast(Item.SourceVeltaNoObject, VeltaNoGraphicalGrouping)
                    ' The first matching case picks the displayed object: a work block with a
                    ' represented object that has an image, a work object that is not a graphical
                    ' element, the parent work object of a layout instance, the parent terminal
                    ' with an image of a terminal junction, or a top-level grouping. If none
                    ' match, the display is cleared.
                    Select Case True
                        Case CurrentBlock IsNot Nothing AndAlso CurrentBlock.RepresentedWorkObject IsNot Nothing AndAlso CurrentBlock.RepresentedWorkObject.HasImageDefined
                            MainView.GraphicalDisplay.SourceVeltaNoObject = CurrentBlock.RepresentedWorkObject
                        Case CurrentWorkObject IsNot Nothing And CurrentGraphicalElement Is Nothing
                            MainView.GraphicalDisplay.SourceVeltaNoObject = CurrentWorkObject
                        Case CurrentLayoutInstance IsNot Nothing AndAlso CurrentLayoutInstance.InstanceOf IsNot Nothing AndAlso CurrentLayoutInstance.InstanceOf.ParentWorkObject IsNot Nothing
                            MainView.GraphicalDisplay.SourceVeltaNoObject = CurrentLayoutInstance.InstanceOf.ParentWorkObject
                        Case CurrentGraphicalTerminalJunction IsNot Nothing AndAlso CurrentGraphicalTerminalJunction.RepresentedJunction IsNot Nothing AndAlso CurrentGraphicalTerminalJunction.RepresentedJunction.ParentTerminal IsNot Nothing AndAlso CType(CurrentGraphicalTerminalJunction.RepresentedJunction.ParentTerminal, VeltaNoWorkObject).HasImageDefined
                            MainView.GraphicalDisplay.SourceVeltaNoObject = CurrentGraphicalTerminalJunction.RepresentedJunction.ParentTerminal
                        Case CurrentGraphicalGrouping IsNot Nothing AndAlso CurrentGraphicalGrouping.TopLevelParentGraphicalObject Is CurrentGraphicalGrouping
                            MainView.GraphicalDisplay.SourceVeltaNoObject = CurrentGraphicalGrouping
                        Case Else
                            MainView.GraphicalDisplay.SourceVeltaNoObject = Nothing
                    End Select
                End If
            End If
        End If

        ' Cells remembered from the previous selection are filled from the newly selected item
        ' before the list is rebuilt, so a cell selected earlier takes its value from the next
        ' item selected.
        For Each CurrentVeltaNoLibraryObjectGraphicalCell In LastSelectedLibraryObjectCells
            CurrentVeltaNoLibraryObjectGraphicalCell.FillValueHolderValueIfRequired(Item)
        Next
        LastSelectedLibraryObjectCells.Clear()

        For Each CurrentUIItem In SelectedVeltaNoUIItems.InnerList
            Dim CurrentVeltaNoLibraryObjectGraphicalCell = TryCast(CurrentUIItem, VeltaNoLibraryObjectGridCell)
            If CurrentVeltaNoLibraryObjectGraphicalCell IsNot Nothing Then
                LastSelectedLibraryObjectCells.Add(CurrentVeltaNoLibraryObjectGraphicalCell)
            End If
        Next

        ' Selecting a main-tree row whose object already has an open view activates that view's
        ' tab instead of opening a new one.
        Dim CurrentVeltaNoGridRow = TryCast(Item, VeltaNoGridRow)
        If CurrentVeltaNoGridRow IsNot Nothing AndAlso CurrentVeltaNoGridRow.GetView Is MainView Then
            Dim CurrentWorkObject = TryCast(CurrentVeltaNoGridRow.SourceVeltaNoObject, VeltaNoGraphicalObject)
            If CurrentWorkObject IsNot Nothing Then
                Dim CurrentOpenedView = MainEditorContainer.ViewTray.GetViewFromRootGraphicalObject(CurrentWorkObject)
                If CurrentOpenedView IsNot Nothing Then
                    CurrentOpenedView.ParentViewTab.Activate()
                End If
            End If
        End If

        If Not SkipSetRibbon Then
            MainEditorContainer.LibraryEditor.Invalidate()
            MainEditorContainer.OptionsView.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Follows the same work-block rule as AddToSelectedItems, but leaves the current source
    ''' unchanged when the block does not qualify, rather than clearing it.
    ''' </summary>
    Public Sub ResetMainViewGraphicalDisplaySourceObject(NewSourceWorkBlock As VeltaNoWorkBlock)
        If NewSourceWorkBlock IsNot Nothing AndAlso NewSourceWorkBlock.RepresentedWorkObject IsNot Nothing AndAlso NewSourceWorkBlock.RepresentedWorkObject.HasImageDefined Then
            MainView.GraphicalDisplay.SourceVeltaNoObject = NewSourceWorkBlock.RepresentedWorkObject
        End If
    End Sub

    ''' <summary>
    ''' When a tab is active, the fallback selection is that tab's root: its graphical editor root
    ''' for graphical editor items, or its tree root row otherwise. With no active tab, the base
    ''' rule applies.
    ''' </summary>
    Protected Overrides Sub SetAlternativeSelectedItem(ByVal CurrentlySelectedItem As VeltaNoInterfaces.IVeltaNoUIItem)
        If MainEditorContainer Is Nothing Then
            Exit Sub
        End If
        Dim ActiveVeltaNoView = MainEditorContainer.ViewTray.ActiveView
        If ActiveVeltaNoView IsNot Nothing Then
            Select Case True
                Case TypeOf CurrentlySelectedItem Is VeltaNoGraphicalEditorItem
                    AlternativeSelectedItem = ActiveVeltaNoView.GraphicalDisplay.RootGraphicalEditorItem
                Case Else
                    AlternativeSelectedItem = ActiveVeltaNoView.TreeView.RootRow
            End Select
        Else
            MyBase.SetAlternativeSelectedItem(CurrentlySelectedItem)
        End If
    End Sub

    ''' <summary>
    ''' In the "Delete" ribbon item's callers, replaces the active view's root object with the
    ''' active view itself, so the delete is addressed to the view. It needs an active view with a
    ''' tree root row.
    ''' </summary>
    Private Sub ReplaceDeleteForRootObjectIfNeeded(ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate)
        Dim CurrentRibbonItem As VeltaNoRibbonItem
        CurrentRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Delete")
        If CurrentRibbonItem IsNot Nothing Then
            Dim CurrentCallerObject As IVeltaNoMenuCaller = Nothing
            ' The match is found first and the list is changed only after the loop, so the
            ' collection is not modified while it is being enumerated. If several callers match,
            ' only the last one is replaced.
            For Each UIItemCurrentCallerObject In CurrentRibbonItem.CallerObjects
                If UIItemCurrentCallerObject Is MainEditorContainer.ViewTray.ActiveView.TreeView.RootRow.SourceVeltaNoObject Then
                    CurrentCallerObject = UIItemCurrentCallerObject
                End If
            Next
            If CurrentCallerObject IsNot Nothing Then
                CurrentRibbonItem.CallerObjects.Remove(CurrentCallerObject)
                CurrentRibbonItem.CallerObjects.Add(MainEditorContainer.ViewTray.ActiveView)
            End If
        End If
    End Sub

    Protected Overrides Sub InvalidateViews()
        If MainView IsNot Nothing Then
            MainView.Invalidate()
        End If
        If MainEditorContainer IsNot Nothing Then
            MainEditorContainer.InvalidateViews()
        End If
    End Sub

#End Region

#Region "Public Overridable methods"
    ''' <summary>
    ''' The form closes only when the session's Quit call returns True; otherwise it stays open.
    ''' </summary>
    Public Overrides Sub Close()
        If VeltaNoGlobalStuff.Session.Quit(False) Then
            MyBase.Close()
        End If
    End Sub

    Public Overloads Function OpenView(UItem As IVeltaNoUIItem) As IVeltaNoView Implements IVeltaNoMainEditor.OpenView
        Return MainEditorContainer.ViewTray.AddView(UItem)
    End Function

    ''' <summary>
    ''' Always passes True as the second AddView argument.
    ''' </summary>
    Public Overrides Function OpenView(ByVal SourceGraphicalElement As VeltaNoGraphicalElement) As IVeltaNoView
        Return MainEditorContainer.ViewTray.AddView(SourceGraphicalElement, True)
    End Function

    ''' <summary>
    ''' Open a view of a given Sky Cad object.
    ''' </summary>
    ''' <param name="SourceObject"></param>
    ''' <param name="ApplyFullZoom"></param>
    ''' <param name="SkipRootSelection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OpenView(ByVal SourceObject As VeltaNoObject, Optional ByVal ApplyFullZoom As Boolean = False, Optional ByVal SkipRootSelection As Boolean = False) As IVeltaNoView
        Return MainEditorContainer.ViewTray.AddView(SourceObject, , , ApplyFullZoom, SkipRootSelection)
    End Function

    ''' <summary>
    ''' Loads the file and opens only the first loaded object, with full zoom, provided it is a work
    ''' object and the session has an active UI. An empty or blank path, or a failed load, returns
    ''' Nothing.
    ''' </summary>
    Public Overrides Function OpenView(ByVal FullFilePath As String) As IVeltaNoView
        Dim ReturnedView As IVeltaNoView = Nothing
        If FullFilePath IsNot Nothing AndAlso FullFilePath.Trim <> "" Then
            Dim ListNewBaseObjects = VeltaNoGlobalStuff.Session.LoadWorkObject(FullFilePath, False)
            If ListNewBaseObjects IsNot Nothing AndAlso ListNewBaseObjects.Count > 0 Then
                Dim NewWorkObject = TryCast(ListNewBaseObjects(0), VeltaNoWorkObject)
                If NewWorkObject IsNot Nothing AndAlso VeltaNoGlobalStuff.Session.ActiveUI IsNot Nothing Then
                    ReturnedView = OpenView(NewWorkObject, True)
                End If
            End If
        End If
        Return ReturnedView
    End Function

    ''' <summary>
    ''' SetToIdle is called with False so that resetting idle functions does not also reselect the
    ''' active tab's root.
    ''' </summary>
    Public Overrides Sub ResetIdleFunctions()
        SetToIdle(False)
        MyBase.ResetIdleFunctions()
    End Sub

    ''' <summary>
    ''' Builds the state string that SetUIStatsForWorkObject reads back. The first line is the state
    ''' of the main-tree row holding this object, and each later line is the root state of an open
    ''' tab whose root is a sub-object of it, with ";IsActive" added for the active tab.
    ''' </summary>
    Public Overrides Function GetUIStatsForWorkObject(ByVal WorkObject As VeltaNoWorkObject) As String
        Dim ReturnedValue As String = ""
        Try
            If MainView Is Nothing Then
                Return ReturnedValue
            End If
            For Each CurrentGridRowExecutedQuery In MainView.TreeView.RootRow.ExecutedQueries
                For Each CurrentVeltaNoGridRow In CurrentGridRowExecutedQuery.Rows
                    If CurrentVeltaNoGridRow.SourceVeltaNoObject Is WorkObject Then
                        ReturnedValue = CurrentVeltaNoGridRow.GetUIStateForGridRow
                        ' Exit For leaves only the inner row loop, so later queries are still
                        ' searched and a later match overwrites the value.
                        Exit For
                    End If
                Next
            Next
            For Each VeltaNoViewTab In MainEditorContainer.ViewTray.ViewTabTray.Tabs
                If VeltaNoViewTab.View.TreeView.RootRow.SourceVeltaNoObject.IsSubObjectOf(WorkObject) Then
                    ReturnedValue += vbNewLine + VeltaNoViewTab.View.TreeView.RootRow.GetUIStateForGridRow
                    If MainEditorContainer.ViewTray.ActiveView Is VeltaNoViewTab.View Then
                        ReturnedValue += ";IsActive"
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any exception produces an empty state, which SetUIStatsForWorkObject treats as
            ' nothing to restore.
            ReturnedValue = ""
        End Try
        Return ReturnedValue
    End Function

    ''' <summary>
    ''' Reopens the views recorded by GetUIStatsForWorkObject. An empty state, or an object with no
    ''' row in the main tree, leaves the UI unchanged.
    ''' </summary>
    Public Overrides Sub SetUIStatsForWorkObject(ByVal WorkObject As VeltaNoWorkObject)
        If WorkObject.UIStateWhenLastClosed.Trim = "" Then
            Return
        End If
        Dim StateArray = WorkObject.UIStateWhenLastClosed.Split(New String() {vbNewLine}, StringSplitOptions.None)
        Dim RootGridRow = MainView.TreeView.RootRow.GetRowBySourceObject(WorkObject)
        If RootGridRow Is Nothing Then
            Return
        End If
        ' While SuspendRefresh is True, Refresh returns at once, so the views opened below do not
        ' each repaint the window. It is set back to False at the end of this method, as is
        ' IsAutomaticallyOpeningViews, also when restoring a view throws.
        VeltaNoGlobalStuff.Session.SuspendRefresh = True
        Try
            RootGridRow.SetQueriesAtItemLoad(StateArray(0))
            IsAutomaticallyOpeningViews = True
            Dim ViewToBeActivated As VeltaNoView = Nothing
            For CurrentIndex = StateArray.GetUpperBound(0) To 1 Step -1
                Dim CurrentStateArray = StateArray(CurrentIndex).Split(";"c)
                Dim CurrentVeltaNoObject = VeltaNoGlobalStuff.Session.GetObjectByHierarchicalPath(CurrentStateArray(0))
                ' Lines whose path no longer resolves to an object are skipped without error.
                If CurrentVeltaNoObject IsNot Nothing Then
                    Dim NewView = MainEditorContainer.ViewTray.AddView(CurrentVeltaNoObject, , , False)
                    If NewView.TreeView.RootRow.SetQueriesAtItemLoad(StateArray(CurrentIndex)) Then
                        ViewToBeActivated = NewView
                    End If
                    NewView.ParentViewTab.RefreshTab()
                End If
            Next
            IsAutomaticallyOpeningViews = False
            If ViewToBeActivated IsNot Nothing Then
                MainEditorContainer.ViewTray.ViewTabTray.ActiveTab = ViewToBeActivated.ParentViewTab
            End If
            ShowOptionsViewIfNeeded()
        Finally
            IsAutomaticallyOpeningViews = False
            VeltaNoGlobalStuff.Session.SuspendRefresh = False
        End Try
    End Sub

    ''' <summary>
    ''' Zooms the container of the main view and then the container of every tab's view.
    ''' </summary>
    Public Sub InitaliseZoomAllForAllViews()
        MainView.GraphicalDisplay.ParentVeltaNoContainer.ZoomAll()
        For Each CurrentVeltaNoViewTab In MainEditorContainer.ViewTray.ViewTabTray.Tabs
            CurrentVeltaNoViewTab.View.GraphicalDisplay.ParentVeltaNoContainer.ZoomAll()
        Next
    End Sub

    ''' <summary>
    ''' Only closing the main view has an effect here; it closes the whole form.
    ''' </summary>
    Public Overrides Sub CloseView(ByVal CurrentView As VeltaNoView)
        If CurrentView Is MainView Then
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the active view's tree panel is visible and the session's last created object
    ''' is a sheet.
    ''' </summary>
    Public Overrides Sub SelectLastCreatedObject()
        Dim CurrentVeltaNoTreeView = TryCast(ActiveView, VeltaNoView)
        If CurrentVeltaNoTreeView Is Nothing Then
            Exit Sub
        End If
        If CurrentVeltaNoTreeView.Panel1Collapsed Then
            Exit Sub
        End If
        Dim CurrentVeltaNoSheet = TryCast(VeltaNoGlobalStuff.Session.LastCreatedObject, VeltaNoSheet)
        If CurrentVeltaNoSheet IsNot Nothing Then
            CurrentVeltaNoTreeView.TreeView.SelectLastCreatedObject()
        End If
    End Sub

    ''' <summary>
    ''' Applies only to the main view's tree. The splitter is set to the tree width plus 20, with a
    ''' floor of 200; for example, a 150 tree gives 200 and a 400 tree gives 420.
    ''' </summary>
    Public Overrides Sub SizeMainViewWidthAccordingToTreeView(TreeView As VeltaNoTreeView)
        If MainEditorContainer IsNot Nothing AndAlso TreeView.GetView Is MainEditorContainer.MainView Then
            Dim NewViewWidth = TreeView.Width + 20
            If NewViewWidth < 200 Then
                NewViewWidth = 200
            End If
            MainEditorContainer.TopSplitContainer.SplitterDistance = NewViewWidth
        End If
    End Sub

    ''' <summary>
    ''' Updates the main tree first, then each tab's tree. The first exception is caught and ends
    ''' the update, so later tabs keep their old display.
    ''' </summary>
    Public Overrides Sub UpdateAllWorkObjectPropertyDisplay(ByVal ModifiedClass As VeltaNoClass)
        Try
            MainEditorContainer.MainView.TreeView.UpdateAllWorkObjectPropertyDisplay(ModifiedClass)
            MainEditorContainer.MainView.TreeView.ResetDisplay(False)
            For Each VeltaNoViewTab In MainEditorContainer.ViewTray.ViewTabTray.Tabs
                VeltaNoViewTab.View.TreeView.UpdateAllWorkObjectPropertyDisplay(ModifiedClass)
                VeltaNoViewTab.View.TreeView.ResetDisplay(False)
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Refreshes collaborative info and resets the cached values of every opened work object.
    ''' Cached query results are cleared before any view repaints, so the views compute fresh
    ''' results.
    ''' </summary>
    Protected Overrides Sub FormRefresh()
        VeltaNoGlobalStuff.Session.RefreshCollaborativeInfo()

        For Each CurrentBaseObject In VeltaNoGlobalStuff.Session.OpenedWorkObjects().List
            Dim CurrentWorkObject = CType(CurrentBaseObject, VeltaNoWorkObject)
            CurrentWorkObject.ResetCashedValues(True)
        Next
        VeltaNoQueryResult.CashedQueryResults.Clear()
        MainEditorContainer.MainView.Refresh()

        If MainEditorContainer.ViewTray.ActiveView IsNot Nothing Then
            ' Holding Shift also resets validation status for the active view's root.
            If My.Computer.Keyboard.ShiftKeyDown Then
                'This resets the validity status of work objects.
                Select Case True
                    ' When the root object is the session itself, validation is reset on each of
                    ' its child work objects instead.
                    Case MainEditorContainer.ViewTray.ActiveView.RootObject Is MainEditorContainer.ViewTray.ActiveView.RootObject.Session
                        'Session is a VeltaNoObject and not a Workobject. It does not have Validation status.
                        For Each CurrentBaseObject In CType(MainEditorContainer.ViewTray.ActiveView.RootObject.Session, VeltaNoObject).ChildrenWorkObjects.List
                            Dim CurrentWorkObject = CType(CurrentBaseObject, VeltaNoWorkObject)
                            CurrentWorkObject.ResetValidationStatus()
                        Next
                    Case Else
                        MainEditorContainer.ViewTray.ActiveView.RootObject.ResetValidationStatus()
                End Select
            End If
            MainEditorContainer.ViewTray.Refresh()
            MainEditorContainer.ViewTray.ActiveView.Refresh()
        End If
        ' The library editor and options view are refreshed last, after the views they describe.
        MainEditorContainer.LibraryEditor.Refresh()
        MainEditorContainer.OptionsView.Refresh()
    End Sub
#End Region

End Class
