' Handles the mouse, paint, resize, parent and source-object events of the graphical display.
' MouseDown records the press positions and then sends a left click through an ordered chain of
' pending editor modes, where the first mode that applies takes the click and returns; if none
' applies, the click selects the hovered item or is recorded as a user click. MouseMove refreshes
' the shared last-position fields that MouseDown and MouseUp read later, and either passes drags
' to ProcessMouseMoveWithCapture or hit-tests for the hovered item. MouseUp completes moves,
' column resizes, zoom windows, area selections and context menus, then clears the selection
' corners set by MouseDown. The mouse and change handlers return early while
' VeltaNoThreadingProcess.ThreadingInProcess is set.
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
Imports System.Drawing.Drawing2D
Imports ElviNo.VeltaNoDrawingImport
Imports System.Math
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Policy


Partial Public Class VeltaNoGraphicalDisplay
    Inherits PictureBox

    Implements IVeltaNoScrollableControl
    Implements IVeltaNoGraphicalDisplay

#Region "Events"

    ''' <summary>
    ''' The order of the checks below decides which pending mode wins a click, so moving a check
    ''' changes behaviour. The position fields are stored before any mode check so that every mode,
    ''' and the following MouseUp, can compare against them.
    ''' </summary>
    Private Sub VeltaNoGraphicalDisplay_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown

        ' While a drawing import is the source, presses are ignored entirely; MouseMove, MouseUp
        ' and MouseWheel do the same.
        If SourceVeltaNoDrawingImport IsNot Nothing Then
            Exit Sub
        End If

        If VeltaNoThreadingProcess.ThreadingInProcess Then
            Exit Sub
        End If

        ' Raw press location for click-and-drag; MouseUp resets it to an empty point.
        _MousePositionBeforeClickAndDrag = e.Location

        ' MouseUp compares its own offset position with this one to decide whether a move
        ' happened, and the right-click hit test on release uses this stored location rather than
        ' the release point.
        _UnadjustedPreviousMouseLocation = GetOffSetPosition(e.Location)

        _MousePositionBeforeMove = e.Location
        _SourceVeltaNoObject.Session.ActiveUI.SourceNavigationObject = Nothing

        Dim lAdjustedMousePosition As Point



        lAdjustedMousePosition = GetAdjustedMouseLocation(e.Location)


        ' The selection rectangle starts at the raw press point; the second corner stays Nothing
        ' until a later mouse move sets it, and MouseUp selects by area only when it has been set.
        _SelectionRectangleFirstCornerPosition = New VeltaNoPoint(e.Location)
        _SelectionRectangleSecondCornerPosition = Nothing

        ' Scaled first corner of a zoom window; MouseUp pairs it with the release point when
        ' ZoomWindowEnabled is set.
        _FirstZoomWindowPoint = _RootGraphicalEditorItem.GetScaledMousePosition(e.Location, True)


        ' Only the left and right buttons are examined, and the right button only has early exits
        ' here; the right-click action itself runs in MouseUp.
        Select Case e.Button

            Case MouseButtons.Right

                If ZoomWindowEnabled Then
                    Exit Sub
                End If

                If _ObjectInCreation IsNot Nothing Then

                    Exit Sub
                End If

            Case MouseButtons.Left


                ' Left-click modes apply only inside an editor form and when no zoom window is
                ' active; during a zoom window the press only records _FirstZoomWindowPoint above.
                If Not ZoomWindowEnabled AndAlso GetView.ParentVeltaNoEditorForm IsNot Nothing Then


                    ' The split itself runs in MouseUp through SplitListBlock, so the press is
                    ' consumed here.
                    If ListBlockBeingSplit Then
                        'No problem i can start the process 
                        Exit Sub
                    End If

                    ' Wire duct insertion takes two clicks: the first, when nothing is being
                    ' inserted yet, opens the "InsertWireDuct" user function call and creates the
                    ' duct; the second click fixes it and closes that same call.
                    If InsertingWireDuct Then
                        If _StretchableLayoutItemBeingInserted Is Nothing Then

                            ResetPreviousPositions(lAdjustedMousePosition)
                            VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("InsertWireDuct", False)

                            AddUserClick(lAdjustedMousePosition)

                            InsertNewWireDuct()

                            Invalidate()
                            Exit Sub
                        Else

                            ' On the second click the pending construction point delta is applied;
                            ' if no construction point is captured the click only repaints and the
                            ' duct stays in creation.
                            If VeltaNoConstructionPoint.MouseCapturedConstructionPoint IsNot Nothing Then
                                VeltaNoConstructionPoint.MouseCapturedConstructionPoint.Move(_RootGraphicalEditorItem.GraphicalContext, VeltaNoConstructionPoint.ConstructionPointMouseDelta, GetView(False), Nothing, False, _ZoomRatio, False)
                            Else
                                Invalidate()

                                Exit Sub
                            End If

                            ' Delta and capture are cleared so the next insertion does not inherit
                            ' this movement.
                            VeltaNoConstructionPoint.ConstructionPointMouseDelta = New Point
                            VeltaNoConstructionPoint.MouseCapturedConstructionPoint = Nothing


                            ' Coordinates are normalised and InCreation cleared before the
                            ' reference is dropped, because once it is Nothing the object can no
                            ' longer be reached from here.
                            _StretchableLayoutItemBeingInserted.SourceVeltaNoGraphicalObject.NormaliseCoordinates()

                            _StretchableLayoutItemBeingInserted.SourceVeltaNoGraphicalObject.InCreation = False


                            _StretchableLayoutItemBeingInserted = Nothing

                            CloseGraphicalEditorUserFunctionCall("InsertWireDuct")

                            Invalidate()
                            Exit Sub
                        End If

                    End If

                    ' Same two-click sequence as the wire duct, using "InsertRail" as the user
                    ' function name for both opening and closing.
                    If InsertingRail Then
                        If _StretchableLayoutItemBeingInserted Is Nothing Then

                            ResetPreviousPositions(lAdjustedMousePosition)
                            VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("InsertRail", False)

                            AddUserClick(lAdjustedMousePosition)

                            InsertNewRail()

                            Invalidate()
                            Exit Sub

                        Else
                            'Fix this rail it is no longer in creation 

                            If VeltaNoConstructionPoint.MouseCapturedConstructionPoint IsNot Nothing Then
                                ' As for wire ducts, the captured point's delta is applied only
                                ' when a point is captured; otherwise the rail stays in creation.
                                VeltaNoConstructionPoint.MouseCapturedConstructionPoint.Move(_RootGraphicalEditorItem.GraphicalContext, VeltaNoConstructionPoint.ConstructionPointMouseDelta, GetView(False), Nothing, False, _ZoomRatio, False)
                            Else
                                Invalidate()

                                Exit Sub
                            End If

                            VeltaNoConstructionPoint.ConstructionPointMouseDelta = New Point
                            VeltaNoConstructionPoint.MouseCapturedConstructionPoint = Nothing


                            _StretchableLayoutItemBeingInserted.SourceVeltaNoGraphicalObject.NormaliseCoordinates()

                            _StretchableLayoutItemBeingInserted.SourceVeltaNoGraphicalObject.InCreation = False


                            _StretchableLayoutItemBeingInserted = Nothing

                            CloseGraphicalEditorUserFunctionCall("InsertRail")

                            Invalidate()
                            Exit Sub

                        End If

                    End If


                    ' A pending layout is placed on release by InsertPendingLayout, so the press
                    ' does nothing.
                    If LayoutPending = True Then
                        Exit Sub
                    End If

                    ' Previous user clicks are cleared so the new insertion point is the only one
                    ' recorded.
                    If ResetGraphicalBlockInsertionPointPending Then
                        UserClicks.Clear()
                        SetGraphicalBlockInsertionPoint(_RootGraphicalEditorItem.GetScaledMousePosition(lAdjustedMousePosition, True))

                        Invalidate()

                        Exit Sub
                    End If


                    ' Each click implements one pending graphical object; once the editor form has
                    ' none left, it is set to idle.
                    If CurrentIdleFunction = "InsertSystemSubSchematic" Then
                        InsertGraphicalObjectToImplement()
                        If GetView.ParentVeltaNoEditorForm IsNot Nothing AndAlso GetView.ParentVeltaNoEditorForm.GraphicalObjectsToImplement.Count = 0 Then
                            GetView.ParentVeltaNoEditorForm.SetToIdle(True, True)
                        End If
                        Invalidate()
                        Exit Sub
                    End If

                    ' Alignment is applied on release through SetAlignObjects.
                    If AlignObjectsPending = True Then
                        'Setting an Align Object in process

                        Exit Sub
                    End If

                    If CurrentIdleFunction = "FormatPainter" Then
                        PasteGraphicalFormat()

                        Exit Sub
                    End If

                    ' Cable indicator insertion points are set on release through
                    ' SetCableIndicatorInsertionPoints.
                    If InsertingCableIndicators = True Then
                        Exit Sub
                    End If

                    ' The first click shows the orientation choices at the click; later clicks go
                    ' to that window, and if SetMouseClick returns False the window reference is
                    ' dropped, which ends OrientableConnectionPointsWindowDisplayed handling for
                    ' the next click.
                    If OrientingConnections Then
                        If OrientableConnectionPointsWindowDisplayed Then
                            ' Y is flipped to measure from the bottom edge, e.g. Height 600 and a
                            ' click at Y 100 gives 500; MouseMove passes the same flipped point
                            ' for hover.
                            If Not _OrientableConnectionPointsWindow.SetMouseClick(New Point(e.Location.X, Height - e.Location.Y)) Then
                                _OrientableConnectionPointsWindow = Nothing
                            End If
                        Else
                            ' No operation used to  be pending so DisplayOpreable Points 
                            DisplayOrientingPossibilities(lAdjustedMousePosition)
                        End If
                        Invalidate()

                        Exit Sub

                    End If

                    If OPRInsertionProcessEnabled = True Then
                        SelectOrInsertOPR()
                        Invalidate()

                        Exit Sub
                    End If

                    If ChamferRectangleCornersEnabled = True Then
                        ' Chamfering starts an elastic line at the scaled click and records its
                        ' position as a user click; MouseUp clears the clicks and returns the form
                        ' to idle.
                        ParentVeltaNoContainer.ParentVeltaNoForm.ElasticStartPoint = New VeltaNoElasticStartPoint(GetView, _RootGraphicalEditorItem.GetScaledMousePosition(e.Location, True))

                        UserClicks.Add(ParentVeltaNoContainer.ParentVeltaNoForm.ElasticStartPoint.Position(GetView))


                        Exit Sub
                    End If

                    If AssociationBlockInsertionPending Then
                        ' Uses the scaled position stored by the last MouseMove instead of
                        ' converting the press location.
                        AddAssociationBlockInsertionPoint(_LastScaledMousePosition)
                        Exit Sub
                    End If

                    If ConnectionNumbersOnAxisPending Then
                        SetConnectionNumberOnAxis(_RootGraphicalEditorItem.GetScaledMousePosition(lAdjustedMousePosition, True))

                        Exit Sub
                    End If

                    If SymbolsOnAxisPending Then
                        SetInsertSymbolsOnAxis(_RootGraphicalEditorItem.GetScaledMousePosition(lAdjustedMousePosition, True))

                        Exit Sub

                    End If
                    If ConnectionInsertionPending Then

                        AddConnectionInsertionPoint(_RootGraphicalEditorItem.GetScaledMousePosition(lAdjustedMousePosition, True))
                        ' Keeps the cursor position current and hides the cross once an insertion
                        ' point has been added.
                        _CurrentMousePosition = GetAdjustedMouseLocation(e.Location)
                        _DrawCross = False

                        Invalidate()
                        Exit Sub

                    End If

                    If ConnectionPointInsertionPending Then


                        AddConnectionPointToWorkBlock()

                        Invalidate()
                        Exit Sub
                    End If

                    ' Rotation stores the first clicked point and the starting angle here;
                    ' RotateObject runs on release.
                    If RotateEnabled Then
                        _RotateFirstClickedPoint = lAdjustedMousePosition
                        SetInitialAngleValue()

                        Exit Sub
                    End If

                    ' While an object is being created the press only hides the cross; MouseMove
                    ' then drives it through SetMouseDelta once user clicks exist.
                    If _ObjectInCreation IsNot Nothing Then
                        _DrawCross = False

                        Exit Sub

                    End If


                    ' A clicked location flag is only remembered here; MouseUp zooms to it and
                    ' clears both flag fields.
                    If _MouseOverLocationFlag IsNot Nothing Then
                        _ClickedLocationFlag = _MouseOverLocationFlag
                        Exit Sub
                    End If

                    If ThumbnailInsertPending = True Then   ' used for the left menu of the Graphical UI


                        InsertPendingthumbnail(_RootGraphicalEditorItem.GetScaledMousePosition(lAdjustedMousePosition, True), False, False, False, False)

                        ' MouseUp resets this flag to False, so a dragged thumbnail is inserted
                        ' once per press.
                        _ThumbnailGotInserted = True
                        'This is used so that the insertion if dragged and dropped is done once
                        Exit Sub
                    End If
                    If _PasteInitialised = True Then
                        PasteGraphicalObjects()
                        Invalidate()
                        Exit Sub
                    End If


                    ' _MouseOverItem comes from the MouseMove hit test. A new editor item wraps
                    ' the same source object and graphical context; the editor form's pending link
                    ' modes are tested before plain selection.
                    If _MouseOverItem IsNot Nothing Then


                        ' We have left clicked in an object
                        ' set it's value to the input depending on the page that we are using

                        Dim lPositionHolder As VeltaNoConstructionPoint = TryCast(_MouseOverItem.SourceVeltaNoObject, VeltaNoConstructionPoint)

                        Dim lMouseOverItem As VeltaNoGraphicalEditorItem = _MouseOverItem

                        Dim lClickedObjectItem As New VeltaNoGraphicalEditorItem(_MouseOverItem.SourceVeltaNoObject, Me, lMouseOverItem.GraphicalContext)

                        If GetView.ParentVeltaNoEditorForm IsNot Nothing Then

                            ' Select Case True runs only the first case whose condition is true,
                            ' so a pending block link outranks a text link, which outranks a
                            ' layout link.
                            Select Case True
                                Case GetView.ParentVeltaNoEditorForm.GraphicalBlockToLink IsNot Nothing
                                    LinkWorkObjects(lClickedObjectItem)

                                Case GetView.ParentVeltaNoEditorForm.TextObjectToLink IsNot Nothing
                                    LinkTextObjectToGraphicalBlock(lClickedObjectItem)

                                Case GetView.ParentVeltaNoEditorForm.LayoutInstancesToLink IsNot Nothing
                                    LinkLayoutInstancesTogether(lClickedObjectItem)

                                Case Else

                                    ' Plain selection: the form goes idle, the item is selected,
                                    ' and the mouse offset, previous positions, layout position,
                                    ' text object and list-block column handle under the press are
                                    ' captured for a following drag; the last two use positions
                                    ' stored by MouseMove.
                                    GetView.ParentVeltaNoEditorForm.SetToIdle(False, True)


                                    lClickedObjectItem.SetSelection()

                                    SetMouseOffSetWithMovedObjectPosition(lClickedObjectItem)

                                    ResetPreviousPositions(e.Location)

                                    SetSelectedLayoutAbsolutePosition(lClickedObjectItem)
                                    SetCurrentSelectedTextObject(lClickedObjectItem, _LastUsnappedScaledMousePosition)
                                    SetCurrentListBlockColumnResizeHandle(lClickedObjectItem, _LastScaledMousePosition)


                            End Select
                        End If

                    Else

                        If CurrentIdleFunction.Trim = "" Then
                            ' In my opinion useless 
                            _RootGraphicalEditorItem.Selected = True


                        End If


                    End If

                    ' Runs after the hover branch whether or not an item was hit: with an idle
                    ' function active, the click is stored as a scaled user click; otherwise a
                    ' pending list block is inserted and the link-with state is reset.
                    If CurrentIdleFunction.Trim <> "" Then

                        ResetPreviousPositions(lAdjustedMousePosition)

                        AddUserClick(_RootGraphicalEditorItem.GetScaledMousePosition(lAdjustedMousePosition, True))

                    Else
                        If _ListBlockBeingInserted IsNot Nothing Then
                            InsertListBlock()

                        End If

                        ResetLinkWith()

                    End If


                End If
        End Select


    End Sub


    ''' <summary>
    ''' Marks the display as hovered and registers it as the parent form's ControlUnderMouse;
    ''' MouseMove also re-registers it on each move.
    ''' </summary>
    Private Sub VeltaNoGraphicalDisplay_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
        If VeltaNoThreadingProcess.ThreadingInProcess Then
            Exit Sub
        End If

        _MouseOverGraphicDisplay = True
        _MouseOverDisplay = True
        If ParentVeltaNoContainer IsNot Nothing AndAlso ParentVeltaNoContainer.ParentVeltaNoForm IsNot Nothing Then

            ParentVeltaNoContainer.ParentVeltaNoForm.ControlUnderMouse = Me

        End If

    End Sub

    Private Sub VeltaNoGraphicalDisplay_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        If VeltaNoThreadingProcess.ThreadingInProcess Then
            Exit Sub
        End If

        _MouseOverGraphicDisplay = False
        ' Clearing the hovered item prevents the next press from acting on an item the cursor
        ' left.
        _MouseOverItem = Nothing
        _MouseOverDisplay = False

        ' The form's ControlUnderMouse is cleared only if it still points to this display, so
        ' another control that already claimed it keeps it.
        If ParentVeltaNoContainer IsNot Nothing AndAlso ParentVeltaNoContainer.ParentVeltaNoForm IsNot Nothing AndAlso ParentVeltaNoContainer.ParentVeltaNoForm.ControlUnderMouse Is Me Then
            ParentVeltaNoContainer.ParentVeltaNoForm.ControlUnderMouse = Nothing

        End If
    End Sub


    ''' <summary>
    ''' Any exception raised inside is caught and ignored, so a failure ends handling of this move
    ''' event without propagating.
    ''' </summary>
    Private Sub VeltaNoGraphicalDisplay_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        Try
            If VeltaNoThreadingProcess.ThreadingInProcess Then
                Exit Sub
            End If
            If SourceVeltaNoDrawingImport IsNot Nothing Then
                Exit Sub
            End If


            _MouseOverGraphicDisplay = True

            If ParentVeltaNoContainer IsNot Nothing AndAlso ParentVeltaNoContainer.ParentVeltaNoForm IsNot Nothing Then

                ParentVeltaNoContainer.ParentVeltaNoForm.ControlUnderMouse = Me

            End If
            ' Events at the same raw pixel as the previous move are ignored before any conversion
            ' or repaint.
            If e.Location = _PreviousUnadjustedMousePosition Then
                Exit Sub
            End If

            _PreviousUnadjustedMousePosition = e.Location

            ' Both fields use the same scaling; the second passes False for the flag. MouseDown
            ' reads them for association block points and for text and column-handle selection.
            _LastScaledMousePosition = _RootGraphicalEditorItem.GetScaledMousePosition(e.Location, True)
            _LastUsnappedScaledMousePosition = _RootGraphicalEditorItem.GetScaledMousePosition(e.Location, False)

            Dim lMouseOffSetPosition As Point = GetOffSetPosition(e.Location)


            Dim lAdjustedMousePosition As Point = GetAdjustedMouseLocation(e.Location)

            ' this is the way to go now 
            _CurrentMousePosition = lAdjustedMousePosition

            ' The parent form's last coordinate and all hover logic need a view, so nothing below
            ' runs without one.
            If GetView Is Nothing Then
                Exit Sub
            End If

            If GetView.ParentVeltaNoForm IsNot Nothing Then
                GetView.ParentVeltaNoForm.SetLastMouseCoordinate(_LastScaledMousePosition)

            End If


            ' Only the first true case runs. With the mouse captured, the move is a drag:
            ' scroll-zoom stays disabled until MouseUp re-enables it. Only the association-block
            ' case with at least one point falls through to the code below; any other matching
            ' case exits.
            Select Case True
                Case Me.Capture
                    If ParentVeltaNoContainer IsNot Nothing Then
                        ParentVeltaNoContainer.ScrollZoomEnabled = False
                    End If


                    ProcessMouseMoveWithCapture(lAdjustedMousePosition, e.Location, e.Button)

                    _MousePositionBeforeMove = e.Location
                    Exit Sub

                Case ListBlockBeingSplit

                    Invalidate()
                    Exit Sub

                Case OrientableConnectionPointsWindowDisplayed
                    _OrientableConnectionPointsWindow.SetMouseOverButton(New Point(e.Location.X, Height - e.Location.Y))


                    Exit Sub

                Case AssociationBlockInsertionPending


                    ' Before the first association point only a cross is drawn; after it, the move
                    ' stretches the rectangle's second corner.
                    If _AssociationBlockInsertionPoints.Count = 0 Then
                        _DrawCross = True
                        Invalidate()
                        Exit Sub
                    End If

                    _SelectionRectangleSecondCornerPosition = New VeltaNoPoint(lAdjustedMousePosition)

            End Select

            _PreviousMousePosition = lAdjustedMousePosition


            ' And binds tighter than Or, so this reads as (object in creation and at least one
            ' user click) or a stretchable item being inserted; in either case the delta is
            ' updated and hover testing is skipped.
            If _ObjectInCreation IsNot Nothing And UserClicks.Count > 0 Or _StretchableLayoutItemBeingInserted IsNot Nothing Then

                SetMouseDelta(_RootGraphicalEditorItem.GetScaledMousePosition(e.Location, True))

                Invalidate()

                Exit Sub
            End If


            Dim lOnlyCheckInclusters As Boolean = False

            If ShouldMouseOverItemBeEvaluated(lOnlyCheckInclusters) Then
                ' The hit test uses the offset position, not the adjusted one, and the result
                ' feeds both the hovered item and its indirectly selected counterpart.
                Dim lHitTestItem As VeltaNoGraphicalEditorItem = HitTest(lMouseOffSetPosition, MouseActions.MouseOver, lOnlyCheckInclusters)

                SetMouseOverItem(lHitTestItem)

                SetMouseOverIndirectlySelectedItem()

                Invalidate()

            Else
                ' Repaints only while something follows the cursor. Because And binds tighter than
                ' Or, the parenthesised group counts only while the cursor is over the display,
                ' whereas OPR insertion, a list block being inserted or connection orienting
                ' repaint regardless.
                If (ThumbnailInsertPending Or _DrawElastic Or _DrawCross _
                    Or _PasteInitialised Or (GetView.ParentVeltaNoEditorForm IsNot Nothing AndAlso GetView.ParentVeltaNoEditorForm.GraphicalObjectsToImplement.Count > 0) _
                    Or LayoutPending) And MouseOverGraphicDisplay _
                    Or OPRInsertionProcessEnabled Or _ListBlockBeingInserted IsNot Nothing Or OrientingConnections Then

                    Me.Invalidate()

                End If

            End If


        Catch ex As Exception

        End Try

    End Sub


    Private Sub VeltaNoGraphicalDisplay_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If VeltaNoThreadingProcess.ThreadingInProcess Then
            Exit Sub
        End If

        If SourceVeltaNoDrawingImport IsNot Nothing Then
            Exit Sub
        End If

        ' Everything below converts positions through the root item, so nothing can run without
        ' it.
        If _RootGraphicalEditorItem Is Nothing Then
            Exit Sub
        End If

        ' Per-press state is reset on every release that gets past the guards above.
        _ThumbnailGotInserted = False
        _SelectedTextFromMaxWidthCorner = Nothing

        Dim lMousePosition As Point = GetOffSetPosition(e.Location)

        If ParentVeltaNoContainer IsNot Nothing Then
            ' Re-enables scroll-zoom, which MouseMove disables during a captured drag.
            ParentVeltaNoContainer.ScrollZoomEnabled = True
        End If


        ' A column resize is committed only when a handle is selected and a non-empty delta has
        ' accumulated.
        If VeltaNoGlobalStuff.Session.SelectedListBlockColumnResizeHandle IsNot Nothing AndAlso VeltaNoGlobalStuff.ListBlockColumnMouseDelta.IsEmpty = False Then

            VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("ResizeListBlockColumnWidth", False)

            ' The horizontal delta is divided by the list block's Scale(1) before being added;
            ' e.g. a delta of 30 at scale 1.5 widens the column by 20, and 25 at scale 2 gives
            ' 12.5, which CInt rounds to the even value 12.
            VeltaNoGlobalStuff.Session.SelectedListBlockColumnResizeHandle.ParentColumn.Width += CInt(VeltaNoGlobalStuff.ListBlockColumnMouseDelta.X / VeltaNoGlobalStuff.Session.SelectedListBlockColumnResizeHandle.ParentColumn.ParentListBlock.Scale(1))

            VeltaNoGlobalStuff.ListBlockColumnMouseDelta = New Point

            Invalidate()

            CloseGraphicalEditorUserFunctionCall("ResizeListBlockColumnWidth")

        End If

        ' A move is committed only when no selection rectangle applies, nothing is in creation, no
        ' location flag was clicked and the offset position differs from the one stored on
        ' MouseDown; a cancelled move only clears its flag, so the cancellation is consumed once.
        If ShouldSelectionRectangleBeDrawn() = False AndAlso _ObjectInCreation Is Nothing AndAlso _ClickedLocationFlag Is Nothing AndAlso lMousePosition <> _UnadjustedPreviousMouseLocation Then

            If _MoveCancelled = False Then
                'If user cancelled the move, just force move to false to reset the current move process
                MoveSelectedObjects(False)
            Else
                _MoveCancelled = False
            End If
        End If
        ' Drag deltas are cleared so the next press starts from zero.
        VeltaNoGlobalStuff.MouseDelta = New Point
        _MousePositionBeforeClickAndDrag = New Point
        UnscaledAndUnadjustedMouseDelta = New Point

        Cursor = Cursors.Default

        ' During connection or association block insertion the method returns here, so the
        ' selection corners and captured construction point cleared at the end are left as they
        ' are.
        If ConnectionInsertionPending Then
            _PanOccured = False

            Exit Sub

        End If

        If AssociationBlockInsertionPending Then

            Exit Sub
        End If

        Dim lAdjustedMousePosition As Point = GetAdjustedMouseLocation(e.Location)

        If ParentVeltaNoContainer IsNot Nothing Then

            Select Case e.Button


                Case MouseButtons.Left


                    ' Alignment is applied at the scaled release point and ends processing of the
                    ' release.
                    If AlignObjectsPending = True Then
                        SetAlignObjects(_RootGraphicalEditorItem.GetScaledMousePosition(lAdjustedMousePosition, True))
                        Exit Sub
                    End If
                    ' The column handle is released whether or not a resize was committed above.
                    If VeltaNoGlobalStuff.Session.SelectedListBlockColumnResizeHandle IsNot Nothing Then

                        VeltaNoGlobalStuff.Session.SelectedListBlockColumnResizeHandle = Nothing

                        Invalidate()

                    End If

                    If InsertingCableIndicators Then
                        SetCableIndicatorInsertionPoints(_RootGraphicalEditorItem.GetScaledMousePosition(lAdjustedMousePosition, True))


                        Exit Sub
                    End If

                    ' After a split, processing continues with the remaining left-button checks.
                    If ListBlockBeingSplit Then
                        SplitListBlock()


                        Invalidate()
                    End If

                    ' Pending layouts are decreased once, and the flag is cleared so later
                    ' releases do not repeat it.
                    If _DecreasePendingLayoutsOnMouseUp Then
                        DecreasePendingayouts()
                        _DecreasePendingLayoutsOnMouseUp = False
                    End If

                    If LayoutPending Then
                        InsertPendingLayout(False)
                        Invalidate()
                        Exit Sub
                    End If

                    ' A zoom window outranks every editor-form action; it is switched off before
                    ' zooming between the press corner and the release point.
                    Select Case True

                        Case ZoomWindowEnabled
                            ZoomWindowEnabled = False
                            Dim pointer As Point = _RootGraphicalEditorItem.GetScaledMousePosition(e.Location, True)
                            ZoomWindow(_FirstZoomWindowPoint, pointer)

                        Case GetView.ParentVeltaNoEditorForm IsNot Nothing

                            Select Case True


                                ' Chamfering ends on release: user clicks are cleared, the elastic
                                ' line is hidden and the form returns to idle.
                                Case ChamferRectangleCornersEnabled
                                    UserClicks.Clear()

                                    _DrawElastic = False

                                    GetView.ParentVeltaNoForm.SetToIdle(False, True)
                                    Invalidate()
                                Case _ClickedLocationFlag IsNot Nothing

                                    _ClickedLocationFlag.ZoomOnClick()
                                    _ClickedLocationFlag = Nothing
                                    _MouseOverLocationFlag = Nothing

                                Case CurrentIdleFunction = "LinkWith"

                                    ' With LinkWith, the first selected UI item becomes the
                                    ' navigation object if it is a graphical block; otherwise, or
                                    ' with no selection, the navigation object becomes Nothing. It
                                    ' is set after the form goes idle.
                                    Dim lLinkingObject As VeltaNoGraphicalBlock = Nothing
                                    If GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count > 0 Then
                                        lLinkingObject = TryCast(GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList(0).SourceVeltaNoObject, VeltaNoGraphicalBlock)
                                    End If
                                    GetView.ParentVeltaNoEditorForm.SetToIdle(True, True)

                                    GetView.ParentVeltaNoEditorForm.SourceNavigationObject = lLinkingObject

                                Case Else

                                    If _ObjectInCreation Is Nothing Then
                                        ' Area selection uses the MouseDown corner and the corner
                                        ' stored during mouse moves, only when nothing is in
                                        ' creation.
                                        If ShouldSelectionRectangleBeDrawn() AndAlso _SelectionRectangleSecondCornerPosition IsNot Nothing Then

                                            _RootGraphicalEditorItem.SelectWithSelectionArea(_SelectionRectangleFirstCornerPosition.Coordinates, _SelectionRectangleSecondCornerPosition.Coordinates)
                                            Invalidate()

                                        End If
                                    End If

                                    If RotateEnabled Then
                                        RotateObject()

                                    End If

                                    ' And evaluates both sides; the click position before a move
                                    ' is reset only when neither creation nor a stretchable
                                    ' insertion continues.
                                    If _ObjectInCreation Is Nothing And _StretchableLayoutItemBeingInserted Is Nothing Then
                                        AdjustedlMouseClickPositionBeforeMove = New Point

                                    End If
                            End Select

                    End Select

                Case MouseButtons.Right

                    Select Case True

                        ' A release after panning does nothing here. Otherwise, with an object in
                        ' creation, the right release removes a construction point.
                        Case Not _PanOccured And _ObjectInCreation IsNot Nothing

                            ' This is needed because some curious firm 
                            '   When Selected a menu Item of a ContextMenu of a Form this makes contact with the form in charge
                            '   Which sends a souurisou Right Mouse up and we jump here

                            RemoveConstructionPoint()
                            Invalidate()

                        Case Not _PanOccured And _ObjectInCreation Is Nothing And CurrentIdleFunction = ""

                            ' With nothing in creation and no idle function, the item under the
                            ' position stored on MouseDown is selected before the ribbon's
                            ' contextual menu opens at the cursor.
                            Dim lHitItem As IVeltaNoUIItem = HitTest(_UnadjustedPreviousMouseLocation, MouseActions.MouseRightClick, False)

                            If lHitItem IsNot Nothing Then
                                lHitItem.Selected = True

                            End If



                            GetView.ParentVeltaNoForm.FormRibbon.RibbonTemplate.GetContextualMenu.Show(Cursor.Position)

                    End Select

                    ' The pan flag is reset after each right release, so only the release that
                    ' ends a pan is suppressed.
                    _PanOccured = False

                Case Else
                    _PanOccured = False
            End Select
        End If

        ' The captured construction point is kept while a rail, duct or other object is still in
        ' creation, since the second insertion click needs it.
        If _StretchableLayoutItemBeingInserted Is Nothing And _ObjectInCreation Is Nothing Then
            VeltaNoConstructionPoint.MouseCapturedConstructionPoint = Nothing
        End If

        ' Clearing both corners ends any selection rectangle; the next MouseDown starts a new one.
        _SelectionRectangleFirstCornerPosition = Nothing

        _SelectionRectangleSecondCornerPosition = Nothing


    End Sub


    ''' <summary>
    ''' Wheel events are only guarded here and cause no action in this handler.
    ''' </summary>
    Private Sub VeltaNoGraphicalDisplay_MouseWheel(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel
        If VeltaNoThreadingProcess.ThreadingInProcess Then
            Exit Sub
        End If

        If SourceVeltaNoDrawingImport IsNot Nothing Then
            Exit Sub
        End If

    End Sub

    Private Sub VeltaNoGraphicalDisplay_Move(sender As Object, e As EventArgs) Handles Me.Move
        ' Repainting on move is skipped while the container reports a zoom in process.
        If ParentVeltaNoContainer IsNot Nothing AndAlso ParentVeltaNoContainer.ZoomInProcess = True Then
            Exit Sub
        End If

        Invalidate()
    End Sub

    Private Sub VeltaNoGraphicalDisplay_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        ' All painting is delegated to Draw, using the event's Graphics and False.
        Draw(e.Graphics, False)
    End Sub

    Private Sub VeltaNoGraphicalDisplay_ParentChanged(sender As Object, e As EventArgs) Handles Me.ParentChanged
        ' This event is fired when Control is added to a parent and also when it is removed (parent = null)

        If ParentVeltaNoContainer IsNot Nothing Then
            ' The container's RealArea takes this display's background colour whenever the display
            ' gets a parent; on removal the container check decides whether anything happens.
            ParentVeltaNoContainer.RealArea.BackColor = BackColor
        End If
    End Sub

    Private Sub VeltaNoGraphicalDisplay_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' A disabled display shows its disabled state and skips the transform update and repaint.
        If Enabled = False Then
            ShowDisabled()

            Exit Sub


        End If

        If SourceVeltaNoDrawingImport IsNot Nothing Then
            ' For an imported drawing, the 2D transform depends on the control size, so it is
            ' recalculated before the repaint.
            CalculateTo2DTransform()
        End If

        Invalidate()

    End Sub

    Private Sub _SourceVeltaNoObject_ImageChanged() Handles _SourceVeltaNoObject.ImageChanged
        ' The container's background follows the work object's image, is cleared when the source
        ' is not a work object, and is then refreshed at once.
        Dim lWorkObject As VeltaNoWorkObject = TryCast(SourceVeltaNoObject, VeltaNoWorkObject)

        If lWorkObject IsNot Nothing Then
            ParentVeltaNoContainer.SetBackGroundImage(lWorkObject.WorkObjectImage)
        Else
            ParentVeltaNoContainer.SetBackGroundImage(Nothing)
        End If

        ParentVeltaNoContainer.Refresh()
    End Sub

    Private Sub _SourceVeltaNoObject_ObjectChildrenChanged(SourceObject As VeltaNoObject) Handles _SourceVeltaNoObject.ObjectChildrenChanged
        ' Child changes repaint the display except while threading is in process.
        If Not VeltaNoThreadingProcess.ThreadingInProcess Then
            Invalidate()
        End If
    End Sub

    Private Sub _SourceVeltaNoObject_ObjectDeleted(SourceObject As VeltaNoObject) Handles _SourceVeltaNoObject.ObjectDeleted
        ' The display is disabled when there is no main graphical element or when RefreshObject on
        ' it returns Nothing; the deleted object is removed from the selection in every case.
        If MainVeltaNoGraphicalElement IsNot Nothing Then
            If MainVeltaNoGraphicalElement.RefreshObject() Is Nothing Then
                Enabled = False
            End If
        Else
            Enabled = False
        End If

        GetView.ParentVeltaNoUI.RemoveFromSelectedItems(SourceObject, False)
    End Sub

    Private Sub _SourceVeltaNoObject_ObjectValueChanged(SourceObject As VeltaNoObject, ValueHolder As IVeltaNoValueHolder) Handles _SourceVeltaNoObject.ObjectValueChanged
        If Not VeltaNoThreadingProcess.ThreadingInProcess Then
            Invalidate()
        End If
    End Sub

    Private Sub _MainVeltaNoGraphicalObject_ObjectChildrenChanged(SourceObject As VeltaNoObject) Handles _MainVeltaNoGraphicalElement.ObjectChildrenChanged
        If Not VeltaNoThreadingProcess.ThreadingInProcess Then
            Invalidate()
        End If
    End Sub

    Private Sub _MainVeltaNoGraphicalObject_ObjectValueChanged(SourceObject As VeltaNoObject, ValueHolder As IVeltaNoValueHolder) Handles _MainVeltaNoGraphicalElement.ObjectValueChanged
        ' Value changes on the main element also skip repainting while the session suspends
        ' refresh.
        If Not VeltaNoThreadingProcess.ThreadingInProcess And Not VeltaNoGlobalStuff.Session.SuspendRefresh Then
            Invalidate()
        End If
    End Sub

    Private Sub _ScrollTimer_Tick(sender As Object, e As EventArgs) Handles _ScrollTimer.Tick
        ' Each timer tick lets AutoScrollIfRequired decide whether to scroll.
        AutoScrollIfRequired()
    End Sub


#End Region


End Class
