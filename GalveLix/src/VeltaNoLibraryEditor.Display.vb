' Shows a symbol library inside a control and turns the user's input into actions on it. The
' control draws the library header and the folder tray, and keeps one thumbnail viewer for each
' expanded folder in the ThumbnailViewers dictionary. SetLibrary picks CurrentLibrary and then
' calls SetThumbnailViewer and Refresh, and Refresh rebuilds the viewer layout between two
' position resets. Dragging in the tray runs as a chain: MouseDown records the start point,
' captured MouseMove events update the drag state and AutoScrollDelta, ScrollTimer ticks keep
' scrolling near the edges, and MouseUp either moves a folder or selects the item that was hit.
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
Imports ElviNo.VeltaNoGlobalStuff
Imports System.Drawing.Drawing2D
Partial Public Class VeltaNoLibraryEditor

    ''' <summary>
    ''' Creates a template when none is passed. When the library is selected, it keeps only the
    ''' Paste entry in the Home tab's Edit section, creating the tab and section if needed. The loop
    ''' runs backwards so that removing items does not shift the indexes it has not yet visited.
    ''' </summary>
    Public Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate Implements VeltaNoInterfaces.IVeltaNoMenuCaller.GetRibbonTemplate, IVeltaNoView.GetRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        If CurrentLibrary.Selected Then
            Dim SelectedRibbonTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
            Dim SelectedRibbonTabSection As VeltaNoRibbonTabSection = SelectedRibbonTab.GetOrCreateSection("Edit", "")
            For Index As Integer = SelectedRibbonTabSection.RibbonItems.Count - 1 To 0 Step -1
                Dim CurrentRibbonItem As VeltaNoRibbonItem = SelectedRibbonTabSection.RibbonItems(Index)
                If CurrentRibbonItem.FunctionCall <> "Paste" Then SelectedRibbonTabSection.RemoveRibbonItemByFunctionCall(CurrentRibbonItem.FunctionCall)
            Next
        End If
        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' Only the four phase-connection calls are handled here, and they go to SetMultiPhase. Every
    ''' other function call is ignored.
    ''' </summary>
    Public Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False) Implements IVeltaNoMenuCaller.ExecuteFunctionCall
        Select Case RibbonItem.FunctionCall
            Case cstOnePhaseConnection, cstTwoPhaseConnection, cstThreePhaseConnection, cstFourPhaseConnection
                SetMultiPhase(RibbonItem)
            Case Else
                Exit Sub
        End Select
    End Sub

    Public Sub CloseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal ForceRefresh As Boolean = False) Implements IVeltaNoMenuCaller.CloseUserFunctionCall
        Session.CloseUserFunctionCall(FunctionCall, False)
    End Sub

    ''' <summary>
    ''' The session decides whether the call may start; its Boolean answer is returned unchanged.
    ''' </summary>
    Public Function InitialiseUserFunctionCall(ByVal FunctionCall As String, Optional ByVal SuspendRefresh As Boolean = False) As Boolean Implements IVeltaNoMenuCaller.InitialiseUserFunctionCall
        Return Session.InitialiseUserFunctionCall(FunctionCall, SuspendRefresh)
    End Function

    ''' <summary>
    ''' Picks the library to show for the selected object, using the first matching rule. The rules
    ''' are: nothing selected, or the object's library already shown, leaves everything as it is;
    ''' the session object uses the session's library; a root object already cached in Libraries
    ''' reuses its entry; a root that has a library caches the object's library; otherwise the
    ''' library named by the "Current symbol library" setting is loaded and cached under the
    ''' environment. Each assignment goes through the CurrentLibrary setter, which discards the
    ''' thumbnail viewers.
    ''' </summary>
    Public Sub SetLibrary(ByVal SelectedObject As VeltaNoObject)
        Try
            Select Case True
                Case SelectedObject Is Nothing
                    ' Exit Sub inside the Try leaves the whole method, so the two early cases also
                    ' skip the viewer rebuild and the Refresh at the end.
                    Exit Sub
                ' Reading CurrentLibrary can itself load the default library when none is set yet.
                Case SelectedObject.CurrentLibrary Is CurrentLibrary
                    Exit Sub
                Case SelectedObject.Session Is SelectedObject
                    CurrentLibrary = SelectedObject.Session.CurrentLibrary
                Case Libraries.ContainsKey(SelectedObject.RootObject)
                    CurrentLibrary = Libraries.Item(SelectedObject.RootObject)
                Case SelectedObject.RootObject.CurrentLibrary IsNot Nothing
                    CurrentLibrary = SelectedObject.CurrentLibrary
                    Libraries.Add(SelectedObject.RootObject, CurrentLibrary)
                Case Else
                    Dim CurrentLibraryName As String = Session.GetSettingByName("Current symbol library").Value(True)
                    Dim NewLibrary As VeltaNoLibrary = SelectedObject.Environment(True).GetLibraryByName(CurrentLibraryName)
                    Libraries.Add(SelectedObject.Environment(True), NewLibrary)
                    CurrentLibrary = NewLibrary
            End Select
        Catch ex As Exception
            'do nothing
        End Try
        ' This still runs after an exception was swallowed above, so the display is rebuilt from
        ' whatever library ended up current.
        SetThumbnailViewer(Nothing)
        Refresh()
    End Sub

    ''' <summary>
    ''' Paints the header area of the editor itself and is called from its Paint handler. It draws
    ''' nothing while refresh is suspended or the library is missing or invalid. The
    ''' alphabetical-order button is drawn after the header so it appears on top.
    ''' </summary>
    Private Sub Draw(ByVal LibraryEditorGraphics As Graphics)
        If SuspendRefresh Then Exit Sub
        Select Case True
            Case CurrentLibrary Is Nothing
                Exit Sub
            Case Not CurrentLibrary.IsValid(False, False)
                Exit Sub
        End Select
        LibraryEditorGraphics.SmoothingMode = SmoothingMode.AntiAlias
        CurrentLibrary.DrawHeader(LibraryEditorGraphics)
        AlphabeticalOrderButton.Draw(LibraryEditorGraphics)
    End Sub

    ''' <summary>
    ''' Paints the folders onto the tray's surface and is called from the tray's Paint handler.
    ''' Unlike Draw, it does not check SuspendRefresh.
    ''' </summary>
    Private Sub DrawFolders(ByVal LibraryEditorGraphics As Graphics)
        Select Case True
            Case CurrentLibrary Is Nothing
                Exit Sub
            Case Not CurrentLibrary.IsValid(False, False)
                Exit Sub
        End Select
        LibraryEditorGraphics.SmoothingMode = SmoothingMode.AntiAlias
        CurrentLibrary.DrawFolders(LibraryEditorGraphics)
    End Sub

    ''' <summary>
    ''' The base Invalidate does not repaint child controls, so each thumbnail viewer is invalidated
    ''' as well.
    ''' </summary>
    Public Overloads Sub Invalidate() Implements IVeltaNoControl.Invalidate, IVeltaNoView.Invalidate
        MyBase.Invalidate()
        For Each ThumbnailViewer As VeltaNoThumbnailViewer In ThumbnailViewers.Values
            ThumbnailViewer.Invalidate()
        Next
    End Sub

    ''' <summary>
    ''' Makes sure thumbnail viewers exist and then lays all of them out. Given a folder, it creates
    ''' a viewer for that folder only; given Nothing, it creates one for every expanded folder that
    ''' lacks one. Each new viewer is placed in a hidden container that is added to the tray. The
    ''' parameter hides the property of the same name, which is why the library itself is reached as
    ''' Me.CurrentLibrary. Layout is resumed after the Try, so it is resumed even when an exception
    ''' is swallowed.
    ''' </summary>
    Public Sub SetThumbnailViewer(Optional ByVal CurrentLibrary As VeltaNoLibraryFolder = Nothing) Implements IVeltaNoLibraryEditor.SetThumbnailViewer
        Me.SuspendLayout()
        Try
            Dim ParentLibrarySelector As VeltaNoLibrarySelector = TryCast(Session.ActiveUI, VeltaNoLibrarySelector)
            ' The method only proceeds when exactly one of these is present: a library selector as
            ' the active UI, or an editor form as the parent.
            If Not ParentLibrarySelector Is Nothing AndAlso Not ParentVeltaNoEditorForm Is Nothing Then Exit Try
            If ParentLibrarySelector Is Nothing AndAlso ParentVeltaNoEditorForm Is Nothing Then Exit Try
            Dim NewThumbnailViewer As VeltaNoThumbnailViewer = Nothing
            Dim NewThumbnailViewerContainer As VeltaNoContainer = Nothing
            If Not CurrentLibrary Is Nothing Then
                If Not ThumbnailViewers.ContainsKey(CurrentLibrary) Then
                    NewThumbnailViewer = New VeltaNoThumbnailViewer
                    NewThumbnailViewerContainer = New VeltaNoContainer
                    NewThumbnailViewerContainer.Visible = False
                    NewThumbnailViewerContainer.Controls.Add(NewThumbnailViewer)
                    LibraryFolderTray.Controls.Add(NewThumbnailViewerContainer)
                    ThumbnailViewers.Add(CurrentLibrary, NewThumbnailViewer)
                End If
            Else
                For Each CurrentLibraryFolder As VeltaNoLibraryFolder In Me.CurrentLibrary.AllLibraryFolders.List
                    If Not CurrentLibraryFolder.Expanded OrElse ThumbnailViewers.ContainsKey(CurrentLibraryFolder) Then Continue For
                    NewThumbnailViewer = New VeltaNoThumbnailViewer
                    NewThumbnailViewerContainer = New VeltaNoContainer
                    NewThumbnailViewerContainer.Visible = False
                    NewThumbnailViewerContainer.Controls.Add(NewThumbnailViewer)
                    LibraryFolderTray.Controls.Add(NewThumbnailViewerContainer)
                    ThumbnailViewers.Add(CurrentLibraryFolder, NewThumbnailViewer)
                Next
            End If
            ' The parameter is reused here as the loop variable. Expanded folders get their viewer
            ' placed at CurrentThumbnailTop, then initialised, sized and shown; collapsed folders
            ' have their container hidden.
            For Each KeyValuePair As KeyValuePair(Of VeltaNoLibraryFolder, VeltaNoThumbnailViewer) In ThumbnailViewers
                CurrentLibrary = KeyValuePair.Key
                NewThumbnailViewer = KeyValuePair.Value
                NewThumbnailViewerContainer = NewThumbnailViewer.ParentVeltaNoContainer
                If CurrentLibrary.Expanded Then
                    ' Example: a folder with no subfolders whose header ends at y=120 gets its
                    ' viewer at y=122. A folder with subfolders places its viewer below the lowest
                    ' bottom among its descendants.
                    Select Case CurrentLibrary.SubFolders.Count
                        Case 0
                            CurrentLibrary.CurrentThumbnailTop = CurrentLibrary.HeaderDisplayedArea.Bottom + 2
                        Case Else
                            CurrentLibrary.CurrentThumbnailTop = CurrentLibrary.LowestDecendentBottomValue(True)
                    End Select
                    NewThumbnailViewerContainer.Top = CurrentLibrary.CurrentThumbnailTop
                    NewThumbnailViewer.Initialise(CurrentLibrary)
                    NewThumbnailViewer.SetDimensions()
                    NewThumbnailViewerContainer.Show()
                    NewThumbnailViewerContainer.Refresh()
                Else
                    If Not NewThumbnailViewerContainer Is Nothing Then
                        NewThumbnailViewerContainer = KeyValuePair.Value.ParentVeltaNoContainer
                        NewThumbnailViewerContainer.Hide()
                    End If
                End If
            Next
            ' The tray is made 15 px narrower than the editor and as tall as the library's lowest
            ' position, so the tray container can scroll over its full content.
            LibraryFolderTray.Width = Width - 15
            LibraryFolderTray.Height = Me.CurrentLibrary.LowestPosition
            ' Pruning happens after the layout pass. Viewers of invalid folders are therefore
            ' still positioned once before they are disposed.
            RemoveUnusedThumbnailViewers()
        Catch ex As Exception
            'do nothing
        End Try
        Me.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Only hides the containers of invalid or collapsed folders. Unlike
    ''' RemoveUnusedThumbnailViewers, it keeps both the viewers and their dictionary entries.
    ''' </summary>
    Public Sub HideThumbnailViewersIfNeeded()
        For Each KeyValuePair As KeyValuePair(Of VeltaNoLibraryFolder, VeltaNoThumbnailViewer) In ThumbnailViewers
            Dim CurrentLibraryFolder As VeltaNoLibraryFolder = KeyValuePair.Key
            If Not CurrentLibraryFolder.IsValid(False, False) OrElse Not KeyValuePair.Key.Expanded Then KeyValuePair.Value.ParentVeltaNoContainer.Hide()
        Next
    End Sub

    ''' <summary>
    ''' Detaches and disposes every container, then empties the dictionary. The CurrentLibrary
    ''' setter calls this because the entries are keyed by folders of the previous library.
    ''' </summary>
    Private Sub RemoveThumbnailViewers()
        For Each KeyValuePair As KeyValuePair(Of VeltaNoLibraryFolder, VeltaNoThumbnailViewer) In ThumbnailViewers
            KeyValuePair.Value.ParentVeltaNoContainer.Parent.Controls.Remove(KeyValuePair.Value.ParentVeltaNoContainer)
            KeyValuePair.Value.ParentVeltaNoContainer.Dispose()
        Next
        ThumbnailViewers.Clear()
    End Sub

    ''' <summary>
    ''' Invalid folders are collected in the first loop and removed in the second, because a
    ''' Dictionary cannot be changed while it is being enumerated.
    ''' </summary>
    Private Sub RemoveUnusedThumbnailViewers()
        Dim ObjectsToRemove As New VeltaNoDictionary
        For Each KeyValuePair As KeyValuePair(Of VeltaNoLibraryFolder, VeltaNoThumbnailViewer) In ThumbnailViewers
            If Not KeyValuePair.Key.IsValid(False, False) Then
                ObjectsToRemove.Add(KeyValuePair.Key, "")
                KeyValuePair.Value.ParentVeltaNoContainer.Dispose()
            End If
        Next
        For Each CurrentLibraryFolder As VeltaNoLibraryFolder In ObjectsToRemove.List
            ThumbnailViewers.Remove(CurrentLibraryFolder)
        Next
    End Sub

    ''' <summary>
    ''' Exits early while the session or this editor suspends refresh. The Exit Sub statements
    ''' inside the Try also skip MyBase.Refresh; a swallowed exception does not.
    ''' </summary>
    Public Overrides Sub Refresh() Implements IVeltaNoLibraryEditor.Refresh
        Try
            If Session.SuspendRefresh Then Exit Sub
            If SuspendRefresh Then Exit Sub
            Dim ParentLibrarySelector As VeltaNoLibrarySelector = TryCast(Session.ActiveUI, VeltaNoLibrarySelector)
            If Not ParentLibrarySelector Is Nothing AndAlso Not ParentVeltaNoEditorForm Is Nothing Then Exit Sub
            If Not CurrentLibrary Is Nothing Then
                ' The library's positions are reset both before and after the viewers are laid out
                ' from them.
                CurrentLibrary.ResetPositions()
                SetThumbnailViewer(Nothing)
                CurrentLibrary.ResetPositions()
            End If
        Catch ex As Exception
            'do nothing
        End Try
        MyBase.Refresh()
    End Sub

    ''' <summary>
    ''' Repaints only the viewers, leaving the editor header and the tray alone.
    ''' </summary>
    Public Sub InvalidateThumbnailViewers()
        For Each KeyValuePair As KeyValuePair(Of VeltaNoLibraryFolder, VeltaNoThumbnailViewer) In ThumbnailViewers
            KeyValuePair.Value.Invalidate()
        Next
    End Sub

    Public Sub InvalidateFolderTray()
        LibraryFolderTray.Invalidate()
    End Sub

    ''' <summary>
    ''' Throws away every viewer and its container, then builds a fresh viewer for each expanded
    ''' folder. The dictionary is cleared first so that SetThumbnailViewer creates new viewers
    ''' instead of finding the disposed ones. Each call also repositions all the viewers built so
    ''' far.
    ''' </summary>
    Public Sub RefreshThumbnailViewers()
        For Each KeyValuePair As KeyValuePair(Of VeltaNoLibraryFolder, VeltaNoThumbnailViewer) In ThumbnailViewers
            KeyValuePair.Value.Hide()
            If Not KeyValuePair.Value.ParentVeltaNoContainer Is Nothing Then
                If Controls.Contains(KeyValuePair.Value.ParentVeltaNoContainer) Then Controls.Remove(KeyValuePair.Value.ParentVeltaNoContainer)
                KeyValuePair.Value.ParentVeltaNoContainer.Dispose()
            End If
            KeyValuePair.Value.Dispose()
        Next
        ThumbnailViewers.Clear()
        For Each CurrentLibraryFolder As VeltaNoLibraryFolder In CurrentLibrary.AllLibraryFolders.List
            If CurrentLibraryFolder.Expanded Then
                ' The library's cached values are reset on both sides of each viewer creation.
                CurrentLibrary.ResetCashedValues(True, Nothing)
                SetThumbnailViewer(CurrentLibraryFolder)
                CurrentLibrary.ResetCashedValues(True, Nothing)
            End If
        Next
    End Sub

    Public Sub ReloadLibrary()
    End Sub

    ''' <summary>
    ''' Returns the first selected UI item whose source object is a library folder, or Nothing when
    ''' there is none.
    ''' </summary>
    Private Function GetSelectedFolder() As VeltaNoLibraryFolder
        For Each CurrentUIItem As IVeltaNoUIItem In ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList
            Dim CoresspondingLibrary As VeltaNoLibraryFolder = TryCast(CurrentUIItem.SourceVeltaNoObject, VeltaNoLibraryFolder)
            If Not CoresspondingLibrary Is Nothing Then Return CoresspondingLibrary
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the catalogue item that matches the object's catalogue ID, copies it, and pastes it
    ''' into the folder selected in the form. It does nothing when there is no object, no selected
    ''' folder, or when the catalogue item is not a graphical object.
    ''' </summary>
    Public Sub AddToExpandedFolder(ByVal CurrentGraphicalObject As VeltaNoGraphicalObject)
        If CurrentGraphicalObject Is Nothing Then Exit Sub
        Dim CurrentFolder As VeltaNoLibraryFolder = GetSelectedFolder()
        If CurrentFolder Is Nothing Then Exit Sub
        Dim NewObject As VeltaNoGraphicalObject = TryCast(CurrentGraphicalObject.Class.Catalogue.CatalogueItem(CurrentGraphicalObject.CatalogueIDProperty.GetValue(CurrentGraphicalObject, True)), VeltaNoGraphicalObject)
        If Not NewObject Is Nothing Then
            NewObject.InternalCopy()
            CurrentFolder.Paste(False, True, True, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Makes the chosen phase item behave like a radio button. It becomes MultiPhaseItem and is
    ''' switched to Active only if its status is None. Every other item in the same ribbon section
    ''' is set to None. Pending connection insertion points in the active view are cleared, which
    ''' requires an editor form parent.
    ''' </summary>
    Private Sub SetMultiPhase(ByVal RibbonItem As VeltaNoRibbonItem)
        MultiPhaseItem = RibbonItem
        If MultiPhaseItem.Status = VeltaNoRibbonItem.Statuses.None Then MultiPhaseItem.Status = VeltaNoRibbonItem.Statuses.Active
        Dim ParentRibbonTabSection As VeltaNoRibbonTabSection = RibbonItem.ParentRibbonTabSection
        For Each CurrentRibbonItem As VeltaNoRibbonItem In ParentRibbonTabSection.RibbonItems
            If Not CurrentRibbonItem Is RibbonItem Then CurrentRibbonItem.Status = VeltaNoRibbonItem.Statuses.None
        Next
        ParentVeltaNoEditorForm.MainEditorContainer.ViewTray.ActiveView.GraphicalDisplay.ConnectionInsertionPoints.Clear()
    End Sub

    Public Sub Initialise()

    End Sub

    ''' <summary>
    ''' This view never reports itself as the active view.
    ''' </summary>
    Public Function IsActiveView() As Boolean Implements IVeltaNoView.IsActiveView
        Return False
    End Function

    Public Sub ReactToKeyPress(ByVal KeyCode As System.Windows.Forms.Keys) Implements IVeltaNoView.ReactToKeyPress
        'do nothing
    End Sub

    ''' <summary>
    ''' Scrolling is handled by the tray container. AutoScrollIfRequired also feeds it synthetic
    ''' wheel events.
    ''' </summary>
    Public Sub ReactToMouseScroll(ByVal e As System.Windows.Forms.MouseEventArgs) Implements VeltaNoInterfaces.IVeltaNoScrollableControl.ReactToMouseScroll
        LibraryFolderTrayContainer.ReactToMouseScroll(e)
    End Sub

    ''' <summary>
    ''' The file watcher's Changed handler calls this. Watcher events can arrive on a thread other
    ''' than the UI thread, so the flag is written under a lock on the editor.
    ''' </summary>
    Private Sub SetLibraryReloadFlag()
        SyncLock Me
            LibraryMustReload = True
        End SyncLock
    End Sub


    ''' <summary>
    ''' Puts each container 1 px below its folder's header. SetThumbnailViewer instead uses 2 px
    ''' below the header, or the bottom of the lowest descendant.
    ''' </summary>
    Public Sub SetThumbnailsPositions() Implements IVeltaNoLibraryEditor.SetThumbnailsPositions
        For Each KeyValuePair As KeyValuePair(Of VeltaNoLibraryFolder, VeltaNoThumbnailViewer) In ThumbnailViewers
            Dim ThumbnailContainer As VeltaNoContainer = KeyValuePair.Value.ParentVeltaNoContainer
            If Not ThumbnailContainer Is Nothing Then ThumbnailContainer.Top = KeyValuePair.Key.HeaderDisplayedArea.Bottom + 1
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing only when no library, not even the default one, is available.
    ''' </summary>
    Public Function HitTest(ByVal MousePosition As Point, Optional ByVal SurfaceTest As Boolean = False) As IVeltaNoUIItem
        If CurrentLibrary Is Nothing Then Return Nothing
        Return CurrentLibrary.HitTest(MousePosition, SurfaceTest)
    End Function

    ''' <summary>
    ''' Converts the tray-local point to absolute coordinates by adding the container's RealArea Y
    ''' offset, because SetAutoScrollDelta compares it with the capture start point and the editor
    ''' height. When FolderMovingPosition.Reset returns True, the dragged-over folder and the
    ''' repaint are skipped for this move.
    ''' </summary>
    Private Sub ProcessMouseMoveWithCapture(ByVal MousePosition As Point)
        LibraryCaptured = True
        MouseOverPosition = MousePosition
        DragOccuring = True
        CurrentAbsoluteMousePosition = New Point(MousePosition.X, MousePosition.Y + LibraryFolderTrayContainer.RealArea.Location.Y)
        SetAutoScrollDelta()
        If FolderMovingPosition.Reset(MouseOverPosition) Then Exit Sub
        DraggedOverFolder = CType(HitTest(MouseOverPosition, False), VeltaNoLibraryFolder)
        LibraryFolderTray.Invalidate()
    End Sub

#Region "IGalveLix"
    ''' <summary>
    ''' Both drawing hooks in this region do nothing for this control.
    ''' </summary>
    Public Sub FreezeControlDrawing() Implements IVeltaNoControl.FreezeControlDrawing, IVeltaNoScrollableControl.FreezeControlDrawing

    End Sub

    Public Sub ThawControlDrawing() Implements IVeltaNoControl.ThawControlDrawing, IVeltaNoScrollableControl.ThawControlDrawing
        'do nothing
    End Sub
#End Region


    ''' <summary>
    ''' Sets the scroll speed and timer from where the drag currently is. There is no scroll without
    ''' a hovered object, without a drag, or within 5 px of the start point. Example with Height 400
    ''' and a start at y=200: y=203 gives 0, y=20 gives +10, and y=350 (more than 340) gives -10.
    ''' The middle band stops the timer but leaves AutoScrollDelta at its last value.
    ''' </summary>
    Private Sub SetAutoScrollDelta()
        If MouseOverObject Is Nothing Then
            AutoScrollDelta = 0
            ScrollTimer.Stop()
            Exit Sub
        End If
        If Not DragOccuring Then
            AutoScrollDelta = 0
            ScrollTimer.Stop()
            Exit Sub
        End If
        Select Case True
            Case Math.Abs(CurrentAbsoluteMousePosition.Y - InitialCaptureMousePosition.Y) < 5
                AutoScrollDelta = 0
                ScrollTimer.Stop()
            Case CurrentAbsoluteMousePosition.Y < 30
                AutoScrollDelta = 10
                If Not ScrollTimer.Enabled Then ScrollTimer.Start()
            Case CurrentAbsoluteMousePosition.Y > Me.Height - 60
                AutoScrollDelta = -10
                If Not ScrollTimer.Enabled Then ScrollTimer.Start()
            Case Else
                ScrollTimer.Stop()
        End Select
    End Sub

    ''' <summary>
    ''' Runs on each timer tick. It stops once the drag has ended or the delta is 0. Otherwise it
    ''' sends a wheel event with the delta as wheel amount and the cursor's screen position, so
    ''' scrolling continues while the mouse is held still near an edge.
    ''' </summary>
    Private Sub AutoScrollIfRequired()
        If Not DragOccuring OrElse AutoScrollDelta = 0 Then
            ScrollTimer.Stop()
            AutoScrollDelta = 0
            Exit Sub
        End If
        Dim MouseArgs As New System.Windows.Forms.MouseEventArgs(MouseButtons.None, 0, Control.MousePosition.X, Control.MousePosition.Y, AutoScrollDelta)
        ReactToMouseScroll(MouseArgs)
    End Sub

    ''' <summary>
    ''' Looks up the function call bound to the pressed keys, expected in the form "prefix:name".
    ''' For example, "Call: Item1" gives the object name "Item1". Without a colon it returns False.
    ''' It then expands the folder holding that object and, only if that folder already has a
    ''' viewer, selects the matching thumbnail and returns True.
    ''' </summary>
    Public Function ExecuteShortcutKeys(PressedKeys As HashSet(Of Integer)) As Boolean Implements IVeltaNoLibraryEditor.ExecuteShortcutKeys
        If ParentVeltaNoEditorForm Is Nothing Then Return False
        Dim FunctionCall As String = ParentVeltaNoEditorForm.GetFunctionCallForKeyBoardShortCut(PressedKeys)
        Dim FunctionCallSegments() As String = FunctionCall.Split(":"c)
        If FunctionCallSegments.GetUpperBound(0) = 0 Then Return False
        Dim ObjectName As String = FunctionCallSegments(1).Trim
        Dim CoresspondingLibraryFolder As VeltaNoLibraryFolder = CurrentLibrary.GetFolderContainingGraphicalObject(ObjectName)
        If CoresspondingLibraryFolder Is Nothing Then Return False
        CoresspondingLibraryFolder.Expanded = True
        Dim CoresspondingGraphicalObject As VeltaNoGraphicalObject = CoresspondingLibraryFolder.GetThumbnailByName(ObjectName)
        If Not CoresspondingGraphicalObject Is Nothing Then
            If ThumbnailViewers.ContainsKey(CoresspondingLibraryFolder) Then
                Dim CoresspondingThumbnailViewer As VeltaNoThumbnailViewer = ThumbnailViewers.Item(CoresspondingLibraryFolder)
                Dim CoresspondingThumbnailItem As New VeltaNoThumbnailViewerItem(CoresspondingGraphicalObject, CoresspondingThumbnailViewer)
                ' The form is set to idle and its selection cleared before the new thumbnail item
                ' is selected, so the thumbnail ends up as the only selection.
                ParentVeltaNoForm.SetToIdle(False, True)
                ParentVeltaNoForm.SelectedVeltaNoUIItems.Clear()
                CoresspondingThumbnailItem.Selected = True
                Invalidate()
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' The pens and brushes below are created lazily, so they may still be Nothing when the control
    ''' is disposed.
    ''' </summary>
    Private Sub VeltaNoLibraryEditor_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        If Not _StandardContourPen Is Nothing Then _StandardContourPen.Dispose()
        If Not _DarkModeContourPen Is Nothing Then _DarkModeContourPen.Dispose()
        If Not _StandardFontBrush Is Nothing Then _StandardFontBrush.Dispose()
        If Not _DarkModeFontBrush Is Nothing Then _DarkModeFontBrush.Dispose()
    End Sub

    ''' <summary>
    ''' A double-click over a hovered item runs the ribbon's double-click action. It is ignored
    ''' while a threading process runs.
    ''' </summary>
    Private Sub VeltaNoLibraryEditor_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        If VeltaNoThreadingProcess.ThreadingInProcess Then Exit Sub
        If MouseOverObject Is Nothing Then Exit Sub
        ParentVeltaNoForm.FormRibbon.RibbonTemplate.ExecuteDoubleClick()
    End Sub

    ''' <summary>
    ''' Clears the hover item, which repaints through its setter, and drops any pending folder-move
    ''' position.
    ''' </summary>
    Private Sub VeltaNoLibraryEditor_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        If VeltaNoThreadingProcess.ThreadingInProcess Then Exit Sub
        MouseOverObject = Nothing
        Invalidate()
        FolderMovingPosition.Reset()
    End Sub

    ''' <summary>
    ''' Mouse moves over the header area. The button's hover flag follows its own hit test, and the
    ''' header hit test then sets the hover object in both cases.
    ''' </summary>
    Private Sub VeltaNoLibraryEditor_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Try
            If VeltaNoThreadingProcess.ThreadingInProcess Then Exit Sub
            If Not ParentVeltaNoForm Is Nothing Then ParentVeltaNoForm.ControlUnderMouse = Me
            If CurrentLibrary Is Nothing Then Exit Sub
            If AlphabeticalOrderButton.HitTest(e.Location) Then
                SetMouseOverObject(Nothing)
                AlphabeticalOrderButton.MouseOver = True
            Else
                AlphabeticalOrderButton.MouseOver = False
            End If
            Dim HitTestResult As IVeltaNoUIItem = CurrentLibrary.HeaderHitTest(e.Location)
            SetMouseOverObject(HitTestResult)
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    ''' <summary>
    ''' A right-click opens the ribbon's context menu at the cursor. Otherwise a click on the
    ''' alphabetical button is consumed by the button, or the hovered item is selected.
    ''' </summary>
    Private Sub VeltaNoLibraryEditor_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Try
            If VeltaNoThreadingProcess.ThreadingInProcess Then Exit Sub
            If e.Button = MouseButtons.Right Then
                ParentVeltaNoForm.FormRibbon.RibbonTemplate.GetContextualMenu.Show(Cursor.Position)
            Else
                If AlphabeticalOrderButton.MouseOver Then
                    AlphabeticalOrderButton.Clicked()
                    Exit Sub
                End If
                If MouseOverObject IsNot Nothing Then MouseOverObject.Selected = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub VeltaNoLibraryEditor_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        If VeltaNoThreadingProcess.ThreadingInProcess Then Exit Sub

    End Sub

    ''' <summary>
    ''' The tray is invalidated on every editor paint, so the folders are repainted after the
    ''' header.
    ''' </summary>
    Private Sub VeltaNoLibraryEditor_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Draw(e.Graphics)
        LibraryFolderTray.Invalidate()
    End Sub

    ''' <summary>
    ''' Creates or shows the viewer for the folder whose expanded state changed, and repositions all
    ''' the viewers.
    ''' </summary>
    Private Sub _CurrentLibrary_ExpandedFolderChanged(ByVal CurrentFolder As VeltaNoLibraryFolder) Handles _CurrentLibrary.ExpandedFolderChanged
        SetThumbnailViewer(CurrentFolder)
    End Sub

    Private Sub _CurrentLibrary_ObjectChildrenChanged(ByVal SourceObject As VeltaNoObject) Handles _CurrentLibrary.ObjectChildrenChanged
        Invalidate()
    End Sub

    Private Sub _CurrentLibrary_ObjectValueChanged(ByVal SourceObject As VeltaNoObject, ByVal ValueHolder As IVeltaNoValueHolder) Handles _CurrentLibrary.ObjectValueChanged
        Invalidate()
    End Sub

    ''' <summary>
    ''' Ignores change events caused by this application saving the current library; any other
    ''' change to the file only sets the reload flag.
    ''' </summary>
    Private Sub _FileSystemWatcher_Changed(sender As Object, e As System.IO.FileSystemEventArgs) Handles _LibraryFileWatcher.Changed
        If VeltaNoLibrary.LibraryBeingSaved Is _CurrentLibrary Then Exit Sub
        If e.ChangeType = IO.WatcherChangeTypes.Changed Then SetLibraryReloadFlag()
    End Sub

    ''' <summary>
    ''' Keeps the tray container under the header and filling the rest of the editor. Example:
    ''' Height 500 and HeaderHeight 39 give Top 40 and Height 460.
    ''' </summary>
    Private Sub VeltaNoLibraryEditor_SizeChanged(sender As Object, e As System.EventArgs) Handles Me.SizeChanged
        Try
            LibraryFolderTrayContainer.Top = CurrentLibrary.HeaderHeight + 1
            LibraryFolderTrayContainer.Height = Me.Height - LibraryFolderTrayContainer.Top
            LibraryFolderTrayContainer.Width = Width
        Catch ex As Exception
            'do nothing
        End Try

    End Sub


    Private Sub _LibraryFolderTray_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles _LibraryFolderTray.MouseDoubleClick
        If VeltaNoThreadingProcess.ThreadingInProcess Then Exit Sub
        If MouseOverObject Is Nothing Then Exit Sub
        ParentVeltaNoForm.FormRibbon.RibbonTemplate.ExecuteDoubleClick()
    End Sub

    ''' <summary>
    ''' Starts a new gesture: the captured flag is cleared and the start point is stored in absolute
    ''' coordinates for the 5 px dead zone in SetAutoScrollDelta. While a button is held, WinForms
    ''' captures the mouse to the tray, and this is what the tray's MouseMove checks.
    ''' </summary>
    Private Sub _LibraryFolderTray_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _LibraryFolderTray.MouseDown
        LibraryCaptured = False
        InitialCaptureMousePosition = New Point(e.Location.X, e.Location.Y + LibraryFolderTrayContainer.RealArea.Location.Y)
        SetAutoScrollDelta()
    End Sub

    Private Sub _LibraryFolderTray_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles _LibraryFolderTray.MouseEnter
        ParentVeltaNoForm.ControlUnderMouse = Me
    End Sub

    Private Sub _LibraryFolderTray_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _LibraryFolderTray.MouseLeave
        ParentVeltaNoForm.ControlUnderMouse = Nothing
        MouseOverObject = Nothing
        FolderMovingPosition.Reset()
        Invalidate()
    End Sub

    ''' <summary>
    ''' While the tray holds the capture, mouse moves count as a drag; otherwise they only update
    ''' the hover item.
    ''' </summary>
    Private Sub _LibraryFolderTray_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _LibraryFolderTray.MouseMove
        If VeltaNoThreadingProcess.ThreadingInProcess Then Exit Sub
        If Not ParentVeltaNoForm Is Nothing Then ParentVeltaNoForm.ControlUnderMouse = Me
        If LibraryFolderTray.Capture Then
            ProcessMouseMoveWithCapture(e.Location)
            Exit Sub
        End If
        SetMouseOverObject(HitTest(e.Location, False))
    End Sub

    ''' <summary>
    ''' Ends the drag. A right-click selects the hovered folder and shows the context menu, leaving
    ''' through an Exit Sub that skips the reset at the end. Otherwise a captured drag first tries
    ''' to move a folder. If there was no drag or no move happened, the item under the cursor
    ''' becomes the only selection and receives the click.
    ''' </summary>
    Private Sub _LibraryFolderTray_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _LibraryFolderTray.MouseUp
        If VeltaNoThreadingProcess.ThreadingInProcess Then Exit Sub
        DragOccuring = False
        If e.Button = MouseButtons.Right Then
            If MouseOverFolder IsNot Nothing Then
                MouseOverFolder.Selected = True
                Invalidate()
            End If
            ParentVeltaNoForm.FormRibbon.RibbonTemplate.GetContextualMenu.Show(Cursor.Position)
            Exit Sub
        End If
        If LibraryCaptured AndAlso FolderMovingPosition.ExecuteMoveFolder() Then
            'Do nothing
        Else
            Dim CurrentUIItem As IVeltaNoUIItem = CurrentLibrary.HitTest(e.Location, False)
            If CurrentUIItem IsNot Nothing Then
                ParentVeltaNoForm.SelectedVeltaNoUIItems.Clear()
                CurrentUIItem.Selected = True
                CurrentUIItem.SubHitTest(e.Location, MouseActions.MouseButtonClick, e.Button)
            End If
        End If
        FolderMovingPosition.Reset()
    End Sub

    ''' <summary>
    ''' The folder-move position line is drawn after the folders so it appears on top of them.
    ''' </summary>
    Private Sub _LibraryFolderTray_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles _LibraryFolderTray.Paint
        DrawFolders(e.Graphics)
        FolderMovingPosition.DrawPositionLine(e.Graphics)
    End Sub

    Private Sub VeltaNoLibraryEditor_Leave(sender As Object, e As System.EventArgs) Handles Me.Leave
        AlphabeticalOrderButton.MouseOver = False
    End Sub

    ''' <summary>
    ''' Each tick advances the auto-scroll while a drag is near an edge.
    ''' </summary>
    Private Sub _ScrollTimer_Tick(sender As Object, e As System.EventArgs) Handles _ScrollTimer.Tick
        AutoScrollIfRequired()
    End Sub

    ''' <summary>
    ''' A drop only ends the drag state here.
    ''' </summary>
    Private Sub _LibraryFolderTray_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles _LibraryFolderTray.DragDrop
        DragOccuring = False
    End Sub
End Class
