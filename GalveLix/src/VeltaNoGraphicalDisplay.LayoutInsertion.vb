' Handles interactive insertion on a PictureBox-based graphical display: layouts, list blocks, OPR
' links, rails, wire ducts and graphical groupings, along with their on-screen previews, arrow-key
' nudging and mouse-wheel dispatch. State lives in fields that several methods share: pending
' items such as ListBlockBeingInserted, PendingLayouts, StretchableLayoutItemBeingInserted and
' SourceOPRForInsertionProcess, plus the last scaled mouse position. Most editing methods open a
' user function call through Session or the parent form and end it with
' CloseGraphicalEditorUserFunctionCall. Rail and wire-duct insertion copy a library item, paste
' it, put its first layout into PendingLayouts, and then pass control to InsertPendingLayout in
' deferred mode.
Imports ElviNo
Imports ElviNo.VeltaNoGlobalStuff
Imports ElviNo.VeltaNoInterfaces

Partial Public Class VeltaNoGraphicalDisplay
    Inherits PictureBox
    Implements IVeltaNoScrollableControl, IVeltaNoGraphicalDisplay

#Region " Methods "


#Region " Drawing "

    Private Sub DrawOrientingConnectionProcess(ByVal GraphicalDisplayGraphics As Graphics)

        ' Draws nothing unless orienting mode is on and the top-level parent offers at least one
        ' orientable position; a Nothing list and an empty list both exit here.
        If Not OrientingConnections Then Exit Sub
        ' The root item's source must be a VeltaNoGraphicalElement, or this cast throws. Points
        ' are then taken from its top-level parent.
        Dim GraphicalObject As VeltaNoGraphicalObject = DirectCast(RootGraphicalEditorItem.SourceVeltaNoGraphicalObject, VeltaNoGraphicalElement).TopLevelParentGraphicalObject
        If GraphicalObject.OrientedConnectionsPotentialPositions Is Nothing Then Exit Sub
        If GraphicalObject.OrientedConnectionsPotentialPositions.Count = 0 Then Exit Sub


        ' The closest point is searched for only while no orientation window is open. Once a
        ' window exists, the field keeps the point chosen before it opened, so the highlight stays
        ' fixed instead of following the cursor.
        If OrientableConnectionPointsWindow Is Nothing Then
            ' -1 marks that no distance has been measured yet, because real distances are not
            ' negative. On a tie the earlier point is kept, since only a strictly smaller distance
            ' replaces it.
            Dim MinimalDistanceFromPoint As Double = -1
            OrientableConnectionPointClosestToCursor = Nothing

            For Each m_OrientableConnectionPoints In GraphicalObject.OrientedConnectionsPotentialPositions

                ' Each group of overlapping connection points is measured through its first point,
                ' so a group counts as one candidate.
                Dim m_ConnectionPoint As VeltaNoConnectionPoint = m_OrientableConnectionPoints.OverlappingConnectionPoints.Item(0)
                Dim NewDistance As Double = m_ConnectionPoint.GetDistanceFrom(GraphicalObject, LastScaledMousePosition)
                If MinimalDistanceFromPoint = -1 Then

                    MinimalDistanceFromPoint = NewDistance
                    OrientableConnectionPointClosestToCursor = m_ConnectionPoint

                Else

                    If NewDistance < MinimalDistanceFromPoint Then
                        MinimalDistanceFromPoint = NewDistance
                        OrientableConnectionPointClosestToCursor = m_ConnectionPoint
                    End If

                End If
            Next
        End If


        If OrientableConnectionPointClosestToCursor IsNot Nothing _
        Then OrientableConnectionPointClosestToCursor.DrawConnectionPointHighlight(GraphicalObject, GraphicalDisplayGraphics, ZoomRatio, _
                                                                                   False, Me.BackColor, OffSet, True, MainVeltaNoGraphicalElement.GetCurrentOffset(ZoomRatio))


        ' The window is drawn after the highlight, so it paints over it.
        If OrientableConnectionPointsWindow IsNot Nothing Then OrientableConnectionPointsWindow.Draw(GraphicalDisplayGraphics)

    End Sub

    ''' <summary>
    ''' Works in two clicks. The first click stores the OPR at the insertion point as the source and
    ''' starts an elastic line from its middle. The second click links the source to the OPR found
    ''' or inserted there, then clears the source and the elastic line.
    ''' </summary>
    Private Sub SelectOrInsertOPR()
        Session.InitialiseUserFunctionCall("SelectOrInsertOPR", True)
        ' Each early Exit Sub inside this Try still runs the Finally block, so the user function
        ' call opened above is closed on every path, including exceptions, which the empty Catch
        ' absorbs.
        Try
            Dim EditorForm As VeltaNoEditorForm = GetView.ParentVeltaNoEditorForm
            If EditorForm Is Nothing Then Exit Sub


            If OPRInsertionPointClosestToCursor Is Nothing Then Exit Sub
            Dim OPRToConnect As VeltaNoOPR = Nothing

            ' An insertion point that already belongs to an OPR is reused. Otherwise a new OPR of
            ' the class the point asks for is created from the library default.
            If Not OPRInsertionPointClosestToCursor.ParentOPR Is Nothing Then
                OPRToConnect = OPRInsertionPointClosestToCursor.ParentOPR
            Else

                'logic to insert opr
                Dim OPRClassToInsert As VeltaNoClass = OPRInsertionPointClosestToCursor.GetOPRTypeToInsert
                If OPRClassToInsert Is Nothing Then Exit Sub

                Dim LibraryOPR As VeltaNoOPR = EditorForm.MainEditorContainer.LibraryEditor.CurrentLibrary.DefaultOPR(OPRClassToInsert)
                If LibraryOPR Is Nothing Then

                    Session.ShowMessage("The library does not have a default OPR of class '" & OPRClassToInsert.Name & "'. Insertion cancelled.", _
                                             MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub

                End If
                Dim InsertLocked As Boolean = True
                ' The library default is copied internally and pasted into the root object. The
                ' pasted object is then placed at the insertion point's displayed position, so it
                ' never keeps the library position.
                LibraryOPR.InternalCopy()
                Dim PastedObjects As List(Of VeltaNoObject) = RootGraphicalEditorItem.SourceVeltaNoGraphicalObject.Paste(
                    False, InsertLocked, True)
                If PastedObjects.Count = 0 Then Exit Sub
                ' Only the first pasted object is used. If it is not an OPR, the whole action ends
                ' without linking.
                OPRToConnect = TryCast(PastedObjects.Item(0), VeltaNoOPR)
                If OPRToConnect Is Nothing Then Exit Sub
                OPRToConnect.SetPosition(
                    OPRInsertionPointClosestToCursor.DisplayedPosition(RootGraphicalEditorItem.SourceVeltaNoGraphicalElement), False)
            End If

            If SourceOPRForInsertionProcess Is Nothing Then
                SourceOPRForInsertionProcess = OPRToConnect
                EditorForm.ElasticStartPoint = New VeltaNoElasticStartPoint(GetView, OPRToConnect.GetBlockMiddlePoint(OPRToConnect.GetNaturalGraphicalContext))
            Else
                SourceOPRForInsertionProcess.LinkWithGraphicalBlock(OPRToConnect)
                ' Cached values on both ends are reset after linking, so each OPR recomputes
                ' anything that depends on its new link.
                SourceOPRForInsertionProcess.ResetCashedValues(True)
                OPRToConnect.ResetCashedValues(True)
                SourceOPRForInsertionProcess = Nothing
                EditorForm.ElasticStartPoint = Nothing
            End If


        Catch Ex As Exception

        Finally
            CloseGraphicalEditorUserFunctionCall("SelectOrInsertOPR")
        End Try
    End Sub


    ''' <summary>
    ''' Only stores the header. The preview and the actual insertion happen later in
    ''' DrawListBlockBeingInserted and InsertListBlock.
    ''' </summary>
    Public Sub InitialiseListBlockInsertion(ByVal HeaderList As VeltaNoListHeader) Implements IVeltaNoGraphicalDisplay.InitialiseListBlockInsertion
        ListBlockBeingInserted = HeaderList
    End Sub

    Private Sub DrawListBlockBeingInserted(ByVal GraphicalDisplayGraphics As Graphics)

        If ListBlockBeingInserted Is Nothing Then Exit Sub
        ' The Y axis is flipped against the control height to change from screen coordinates to
        ' drawing coordinates; with a height of 600 and a mouse Y of 100, the preview is drawn at
        ' Y = 500.
        Dim Position As Point = New Point(CurrentMousePosition.X, Me.Height - CurrentMousePosition.Y)

        ' The already-drawn set is seeded with the root element before the selected block is
        ' drawn.
        Dim AlreadyDrawn As New VeltaNoDictionary
        AlreadyDrawn.Add(RootGraphicalEditorItem.SourceVeltaNoGraphicalElement, "")

        ListBlockBeingInserted.DrawSelected(AlreadyDrawn, GraphicalDisplayGraphics, ZoomRatio, Me.BackColor, True, Position)
    End Sub


    Public Sub InsertListBlock() Implements IVeltaNoGraphicalDisplay.InsertListBlock
        If ListBlockBeingInserted Is Nothing Then Exit Sub
        ' Places the pending list block at the last scaled mouse position, shows it, and wraps it
        ' in a selected editor item. The pending field is cleared so the preview stops drawing,
        ' and the editor returns to idle.
        ListBlockBeingInserted.Move(RootGraphicalEditorItem.GraphicalContext, LastScaledMousePosition, 1)
        ListBlockBeingInserted.Displayed = True
        Dim ListBlockGraphicalEditorItem As New VeltaNoGraphicalEditorItem(ListBlockBeingInserted, Me, Nothing)
        ListBlockGraphicalEditorItem.Selected = True
        ListBlockBeingInserted = Nothing

        CloseGraphicalEditorUserFunctionCall("InsertListBlock")
        GetView.ParentVeltaNoForm.SetToIdle(True)
    End Sub

    ''' <summary>
    ''' Inserts the pending layout under whatever is below the cursor. A hovered layout instance
    ''' takes priority, then a layout block shown as the main element, then a sheet; with none of
    ''' these it returns Nothing. With SkipIdle set, the decrease of the pending count is deferred
    ''' to mouse-up, and the user function call stays open for the caller to finish.
    ''' </summary>
    Public Function InsertPendingLayout(Optional ByVal SkipIdle As Boolean = False) As VeltaNoGraphicalEditorItem
        Try
            If Not LayoutPending Then Return Nothing
            ' Runs before any parent is resolved. When the root item is a layout block, it may
            ' paste a copy of the pending layout's work object into the project.
            InsertPendingLayoutBelongsToProjectPart()

            Dim ParentLayoutInstance As VeltaNoLayoutInstance = Nothing
            Dim ParentGraphicalContext As VeltaNoDictionary = Nothing

            ' Only a hovered item that is a graphical editor item supplies a parent instance and
            ' context; any other hovered item is ignored.
            If MouseOverItem IsNot Nothing Then
                Dim ParentGraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(MouseOverItem, VeltaNoGraphicalEditorItem)
                If ParentGraphicalEditorItem IsNot Nothing Then
                    ParentLayoutInstance = TryCast(MouseOverItem.SourceVeltaNoObject, VeltaNoLayoutInstance)
                    ParentGraphicalContext = ParentGraphicalEditorItem.GraphicalContext
                End If
            End If

            Dim ParentLayoutBlock As VeltaNoLayoutBlock = TryCast(MainVeltaNoGraphicalElement, VeltaNoLayoutBlock)
            Dim ParentSheet As VeltaNoSheet = TryCast(MainVeltaNoGraphicalElement, VeltaNoSheet)

            If ParentLayoutBlock Is Nothing And ParentSheet Is Nothing And ParentLayoutInstance Is Nothing Then Return Nothing
            Dim LayoutElementToInsert As VeltaNoGraphicalElement = Nothing
            Dim GraphicalContext As New VeltaNoDictionary
            ' Returns here before the user function call is opened, so no close is needed on this
            ' path.
            If GetView Is Nothing OrElse GetView.ParentVeltaNoForm Is Nothing Then Return Nothing

            GetView.ParentVeltaNoForm.InitialiseUserFunctionCall("InsertPendingLayout", False)


            ' Select Case True runs the first true branch only, which sets the priority: instance,
            ' then block, then sheet.
            Select Case True
                Case ParentLayoutInstance IsNot Nothing

                    ' The cursor is made relative to the parent instance's position in its context
                    ' and then unrotated into the instance's own frame; for example, a cursor at
                    ' (150,80) over an instance placed at (100,50) gives (50,30) before
                    ' unrotation.
                    Dim PointToInsert As Point = New Point(LastScaledMousePosition.X - ParentLayoutInstance.GetContextPosition(ParentGraphicalContext).X, LastScaledMousePosition.Y - ParentLayoutInstance.GetContextPosition(ParentGraphicalContext).Y)
                    PointToInsert = ParentLayoutInstance.GetUnRotatedPoint(PointToInsert)

                    Dim NewLayoutInstance As VeltaNoLayoutInstance = VeltaNoLayoutInstance.GetLayoutInstance(ParentLayoutInstance.InstanceOf, PendingLayout, PointToInsert, ParentGraphicalContext)
                    If NewLayoutInstance Is Nothing Then
                        CloseGraphicalEditorUserFunctionCall("InsertPendingLayout")
                        Return Nothing
                    End If
                    LayoutElementToInsert = NewLayoutInstance
                    ' The new context is the parent's context extended with the definition the
                    ' parent instance is built from and with the new instance, in that order.
                    GraphicalContext = New VeltaNoDictionary(ParentGraphicalContext)
                    GraphicalContext.Add(ParentLayoutInstance.InstanceOf, "")
                    GraphicalContext.Add(NewLayoutInstance, "")

                Case ParentLayoutBlock IsNot Nothing
                    ' A layout cannot be inserted into itself, so this case is rejected.
                    If ParentLayoutBlock Is PendingLayout Then
                        CloseGraphicalEditorUserFunctionCall("InsertPendingLayout")
                        Return Nothing
                    End If


                    LayoutElementToInsert = VeltaNoLayoutInstance.GetLayoutInstance(ParentLayoutBlock, PendingLayout, Me.LastScaledMousePosition, ParentLayoutBlock.GetNaturalGraphicalContext)
                    If LayoutElementToInsert Is Nothing Then
                        CloseGraphicalEditorUserFunctionCall("InsertPendingLayout")
                        Return Nothing
                    End If
                    GraphicalContext = LayoutElementToInsert.GetNaturalGraphicalContext


                Case ParentSheet IsNot Nothing
                    ' On a sheet the layout is added as a representation instead of an instance.
                    LayoutElementToInsert = New VeltaNoLayoutRepresentation(ParentSheet, PendingLayout, LastScaledMousePosition, "Layout representation", False, False)
                    GraphicalContext = LayoutElementToInsert.GetNaturalGraphicalContext

            End Select


            If LayoutElementToInsert Is Nothing Then Return Nothing
            If SkipIdle Then
                ' In deferred mode the pending count is lowered at mouse-up instead of now.
                DecreasePendingLayoutsOnMouseUp = True
            Else
                DecreasePendingayouts()
            End If


            Dim PendingLayoutEditorItem As New VeltaNoGraphicalEditorItem(LayoutElementToInsert, Me, GraphicalContext)
            Dim ParentEditorForm As VeltaNoEditorForm = GetView.ParentVeltaNoEditorForm
            Dim InsertedLayoutInstance As VeltaNoLayoutInstance = TryCast(PendingLayoutEditorItem.SourceVeltaNoObject, VeltaNoLayoutInstance)
            ' A new instance inside a layout block is handed to that block to be justified right
            ' after it is created.
            If InsertedLayoutInstance IsNot Nothing AndAlso InsertedLayoutInstance.ParentLayoutBlock IsNot Nothing _
            Then InsertedLayoutInstance.ParentLayoutBlock.JustifyChildInstance(InsertedLayoutInstance)
            If Not SkipIdle Then

                CloseGraphicalEditorUserFunctionCall("InsertPendingLayout")
                ' The editor goes idle and the new item is selected only once no layouts are left
                ' pending; otherwise the next pending layout can still be placed.
                If Not LayoutPending Then
                    GetView.ParentVeltaNoForm.SetToIdle()
                    PendingLayoutEditorItem.Selected = True
                End If
            End If
            Return PendingLayoutEditorItem




        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs only when the root item shows a layout block and the pending layout's work object
    ''' belongs to a class catalogue. It copies that work object into the root work object of the
    ''' displayed element and places it where the root layout block is located. The editor form's
    ''' ElementsToLayout is then replaced by the copy's first layout block; all errors are absorbed.
    ''' </summary>
    Private Sub InsertPendingLayoutBelongsToProjectPart()

        Try

            If GetView Is Nothing OrElse GetView.ParentVeltaNoEditorForm Is Nothing Then Exit Sub
            If PendingLayout Is Nothing Then Exit Sub
            If RootGraphicalEditorItem.SourceLayoutBlock Is Nothing Then Exit Sub

            If PendingLayout.ParentWorkObject Is Nothing Then Exit Sub
            If PendingLayout.ParentWorkObject.ParentClassCatalogue Is Nothing Then Exit Sub

            If DirectCast(RootGraphicalEditorItem.SourceVeltaNoGraphicalElement, VeltaNoObject).RootWorkObject Is Nothing Then Exit Sub

            PendingLayout.ParentWorkObject.InternalCopy()

            Dim PastedObjects As List(Of VeltaNoObject) = DirectCast(RootGraphicalEditorItem.SourceVeltaNoGraphicalElement, VeltaNoObject).RootWorkObject.Paste(True, True, True)
            If PastedObjects Is Nothing OrElse PastedObjects.Count = 0 Then Exit Sub

            Dim PastedWorkObject As VeltaNoWorkObject = TryCast(PastedObjects.Item(0), VeltaNoWorkObject)
            If PastedWorkObject Is Nothing Then Exit Sub

            PastedWorkObject.Locate(RootGraphicalEditorItem.SourceLayoutBlock.LocatedIn)
            If PastedWorkObject.ChildrenLayouts.Count = 0 Then Exit Sub
            Dim RelatedLayoutBlock As VeltaNoLayoutBlock = TryCast(PastedWorkObject.ChildrenLayouts.List(0), VeltaNoLayoutBlock)
            If RelatedLayoutBlock Is Nothing Then Exit Sub
            GetView.ParentVeltaNoEditorForm.ElementsToLayout.Clear()
            GetView.ParentVeltaNoEditorForm.ElementsToLayout.Add(RelatedLayoutBlock, "")
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Adjusts a temporary multi-phase spacing offset by one environment spacing step per wheel
    ''' event, clamped at zero, and then repaints.
    ''' </summary>
    Private Sub IncreaseTempMultiPhaseSpacing(ByVal MouseWheelDelta As Integer)
        Dim PrevioutTempDeltaMultiPhaseSpacing As Integer = TempDeltaMultiPhaseSpacing

        Try
            ' Sense is +1 for a positive delta and -1 for a negative one. A zero delta yields 0/0
            ' = NaN, whose conversion to Integer throws, and the catch restores the previous
            ' value.
            Dim Sense As Integer = Math.Abs(MouseWheelDelta) / MouseWheelDelta
            ' Scrolling up lowers the offset and scrolling down raises it; with a spacing of 5 and
            ' an offset of 3, +120 gives -2 clamped to 0, while -120 gives 8.
            TempDeltaMultiPhaseSpacing = TempDeltaMultiPhaseSpacing - (Session.Environment(True).MultiPhaseSpacing * Sense)

            If Me.TempDeltaMultiPhaseSpacing < 0 Then Me.TempDeltaMultiPhaseSpacing = 0
        Catch ex As Exception
            TempDeltaMultiPhaseSpacing = PrevioutTempDeltaMultiPhaseSpacing
        End Try

        Invalidate()


    End Sub


#End Region 'Drawing

    ''' <summary>
    ''' Opens the orientation window for the closest point that DrawOrientingConnectionProcess
    ''' found. That closest point then stays fixed while the window is open, and a NoData
    ''' configuration opens no window.
    ''' </summary>
    Private Sub DisplayOrientingPossibilities(ByVal ScaledMousePosition As Point)
        Dim PotentialConnections As VeltaNoOrientableConnectionPoints = RootGraphicalEditorItem.SourceVeltaNoGraphicalObject.GetOrientableConnectionPointsOnPosition(OrientableConnectionPointClosestToCursor)
        If PotentialConnections Is Nothing Then Exit Sub
        Select Case PotentialConnections.ConnectionPointsConfiguration
            Case VeltaNoOrientableConnectionPoints.ConnectionPointsConfigurations.NoData
                'Nothing to display
            Case Else
                OrientableConnectionPointsWindow = New VeltaNoOrientedConnectionWindow(PotentialConnections, Me)
        End Select


    End Sub

    ''' <summary>
    ''' Arrow keys nudge the selection by one minimal increment. The delta is written to the shared
    ''' MouseDelta before each call to MoveSelectedObjects. Up is positive Y, matching the flipped
    ''' drawing axis, and keys other than the four arrows do nothing.
    ''' </summary>
    Public Sub ReactToKeyPress(ByVal KeyCode As Keys) Implements IVeltaNoGraphicalDisplay.ReactToKeyPress
        If AreGraphicalItemsSelected() Then


            Const InhibitNoMoveChecks As Boolean = True


            Dim MinimalIncrement As Integer = GetMinimalMoveIncrement()


            Select Case KeyCode
                Case Keys.Left
                    VeltaNoGlobalStuff.MouseDelta = New Point(-MinimalIncrement, 0)

                    MoveSelectedObjects(InhibitNoMoveChecks)


                Case Keys.Right
                    VeltaNoGlobalStuff.MouseDelta = New Point(MinimalIncrement, 0)
                    MoveSelectedObjects(InhibitNoMoveChecks)

                Case Keys.Up
                    VeltaNoGlobalStuff.MouseDelta = New Point(0, MinimalIncrement)
                    MoveSelectedObjects(InhibitNoMoveChecks)

                Case Keys.Down
                    VeltaNoGlobalStuff.MouseDelta = New Point(0, -MinimalIncrement)
                    MoveSelectedObjects(InhibitNoMoveChecks)

            End Select
        End If
    End Sub


    ''' <summary>
    ''' The increment is 10 without snapping, one grid step with grid snap, and the grid step
    ''' divided by the sub-grid divider with sub-grid snap. For example, 10 / 4 = 2.5 is rounded to
    ''' 2 by the Integer conversion. Any exception yields 0, so a nudge then moves nothing.
    ''' </summary>
    Private Function GetMinimalMoveIncrement() As Integer
        Try

            Dim MinimalIncrement As Integer = 10
            Select Case GetView.SnapToGrid(False)
                Case VeltaNoGraphicalElement.GridSnapStatuses.SubGridSnap
                    MinimalIncrement = RootGraphicalEditorItem.SourceVeltaNoObject.
                                Environment(True).GridStep / RootGraphicalEditorItem.SourceVeltaNoObject.Environment(True).SubGridDevider
                Case VeltaNoGraphicalElement.GridSnapStatuses.GridSnap
                    MinimalIncrement = RootGraphicalEditorItem.SourceVeltaNoObject.
                                Environment(True).GridStep

            End Select
            Return MinimalIncrement
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Applies the format held by the editor form's format painter source to the graphical object
    ''' under the cursor; without a hovered graphical object, nothing happens and no call is opened.
    ''' </summary>
    Private Sub PasteGraphicalFormat()
        If GetView.ParentVeltaNoEditorForm Is Nothing Then Exit Sub
        If MouseOverItem IsNot Nothing Then
            Dim MouseOverGraphicalObject As VeltaNoGraphicalObject = TryCast(MouseOverItem.SourceVeltaNoObject, VeltaNoGraphicalObject)

            If MouseOverGraphicalObject IsNot Nothing Then
                Session.InitialiseUserFunctionCall("PasteGraphicalFormat", True)
                MouseOverGraphicalObject.FormatPainterPaste(
                GetView.ParentVeltaNoEditorForm.SourceFormatPainterGraphicalObject)
                CloseGraphicalEditorUserFunctionCall("FormatPainter")
            End If
        End If
    End Sub

    Public Sub CancelClickAndDrag() Implements IVeltaNoGraphicalDisplay.CancelClickAndDrag

        ' Acts only during a drag that has a selection and a non-zero accumulated delta.
        If Not AreGraphicalItemsSelected() OrElse MouseDelta.IsEmpty Then Exit Sub
        MouseOverItem = Nothing
        ' The hover item and the shared delta are cleared before the root item is selected.
        VeltaNoGlobalStuff.MouseDelta = New Point

        RootGraphicalEditorItem.Selected = True
    End Sub

    ''' <summary>
    ''' Places the first queued graphical object at the last scaled mouse position inside a sheet or
    ''' grouping. The object is removed from the queue before it is implemented, so each call
    ''' consumes at most one queued object.
    ''' </summary>
    Private Sub InsertGraphicalObjectToImplement()
        Session.InitialiseUserFunctionCall("InsertGraphicalObjectToImplement", True)
        Dim TargetGraphicalObject As VeltaNoGraphicalObject = TryCast(MainVeltaNoGraphicalElement, VeltaNoGraphicalObject)
        Dim ParentSheet As VeltaNoSheet = TryCast(TargetGraphicalObject, VeltaNoSheet)
        Dim ParentGroup As VeltaNoGraphicalGrouping = TryCast(TargetGraphicalObject, VeltaNoGraphicalGrouping)

        ' Any other main element is refused with a message, and the call is closed before
        ' returning.
        If ParentSheet Is Nothing AndAlso ParentGroup Is Nothing Then
            Session.ShowMessage("Graphical groupings can only be implemented within a sheet or another graphical grouping.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            CloseGraphicalEditorUserFunctionCall("InsertGraphicalObjectToImplement")
            Exit Sub
        End If

        Dim ParentEditorForm As VeltaNoEditorForm = GetView.ParentVeltaNoEditorForm

        If ParentEditorForm Is Nothing OrElse ParentEditorForm.GraphicalObjectsToImplement.Count = 0 Then
            CloseGraphicalEditorUserFunctionCall("InsertGraphicalObjectToImplement")
            Exit Sub
        End If

        Dim GraphicalObjectToImplement As VeltaNoGraphicalObject = TryCast(ParentEditorForm.GraphicalObjectsToImplement.List(0), VeltaNoGraphicalObject)


        If GraphicalObjectToImplement IsNot Nothing Then
            ParentEditorForm.GraphicalObjectsToImplement.Remove(GraphicalObjectToImplement)
            GraphicalObjectToImplement.ImplementOnGraphicalObject(TargetGraphicalObject, LastScaledMousePosition)
        End If
        CloseGraphicalEditorUserFunctionCall("InsertGraphicalObjectToImplement")

    End Sub
    ''' <summary>
    ''' Moves the main graphical block's insertion point to the given position. The view is then
    ''' panned by the returned old insertion point scaled by the zoom, with X negated and Y kept
    ''' because of the flipped axis; an old point of (20,30) at zoom 2 pans by (-40,60).
    ''' </summary>
    Private Sub SetGraphicalBlockInsertionPoint(ByVal AdjustedMousePosition As Point)


        Session.InitialiseUserFunctionCall("SetGraphicalBlockInsertionPoint", True)

        Dim TargetGraphicalBlock As VeltaNoGraphicalBlock = TryCast(MainVeltaNoGraphicalElement, VeltaNoGraphicalBlock)
        If TargetGraphicalBlock Is Nothing Then
            CloseGraphicalEditorUserFunctionCall("SetGraphicalBlockInsertionPoint")
            Exit Sub
        End If

        Dim OldPositionInsertionPoint As Point = TargetGraphicalBlock.SetInsertionPoint(AdjustedMousePosition)

        Pan(New Point(-OldPositionInsertionPoint.X * ZoomRatio, OldPositionInsertionPoint.Y * ZoomRatio))
        GetView.ParentVeltaNoForm.SetToIdle()
        CloseGraphicalEditorUserFunctionCall("SetGraphicalBlockInsertionPoint")
    End Sub
    ''' <summary>
    ''' Pastes a copy of the library's last used rail into the current layout block's work object
    ''' and queues its first layout as the only pending layout. The layout is inserted in deferred
    ''' mode and marked as in creation, and its Point1 is set to the origin and captured for
    ''' construction-point dragging.
    ''' </summary>
    Private Sub InsertNewRail()
        Try


            ' Insertion is skipped when the viewer status for the "LayoutElement" function call is
            ' greater than -1.
            If Session.GetViewerStatusForFunctionCall("LayoutElement", True) > -1 Then Exit Sub

            Dim LastUsedRail As VeltaNoRail = MainVeltaNoGraphicalElement.Session.CurrentLibrary.LastUsedRail
            If LastUsedRail Is Nothing Then Exit Sub

            Dim CurrentLayoutBlock As VeltaNoLayoutBlock = TryCast(MainVeltaNoGraphicalElement, VeltaNoLayoutBlock)
            If CurrentLayoutBlock Is Nothing Then Exit Sub

            LastUsedRail.InternalCopy()
            Dim PastedObjects As List(Of VeltaNoObject) = CurrentLayoutBlock.ParentWorkObject.Paste(True, True, False)
            If PastedObjects Is Nothing OrElse PastedObjects.Count = 0 Then Exit Sub
            Dim PastedRail As VeltaNoRail = TryCast(PastedObjects.Item(0), VeltaNoRail)
            If PastedRail Is Nothing Then Exit Sub
            If PastedRail.ChildrenLayouts.Count = 0 Then Exit Sub

            ' PendingLayouts is replaced rather than added to, so only the pasted rail's layout is
            ' inserted.
            PendingLayouts = New VeltaNoDictionary
            PendingLayouts.Add(PastedRail.ChildrenLayouts.List(0), "")


            ' SkipIdle keeps the user function call open and defers the pending-count decrease
            ' while the rail is stretched. If Nothing comes back, the next line throws and the
            ' catch resets the capture state.
            StretchableLayoutItemBeingInserted = InsertPendingLayout(True)
            StretchableLayoutItemBeingInserted.SourceVeltaNoGraphicalObject.InCreation = True
            ' The cast requires the inserted layout to be stretchable; otherwise it throws, and
            ' the catch handles it like any other failure.
            Dim StretchableInstance As VeltaNoStretchableLayoutInstance = DirectCast(StretchableLayoutItemBeingInserted.SourceVeltaNoGraphicalObject, VeltaNoStretchableLayoutInstance)

            ' Point1 is positioned in the item's context extended with Point1 itself.
            Dim Point1Context As New VeltaNoDictionary(StretchableLayoutItemBeingInserted.GraphicalContext)
            Point1Context.Add(StretchableInstance.Point1, "")
            StretchableInstance.SetPoint1Position(Point1Context, New Point(0, 0))
            RootGraphicalEditorItem.Selected = True

            ' Point1 becomes the shared captured construction point with a zero starting delta.
            VeltaNoConstructionPoint.ConstructionPointMouseDelta = New Point(0, 0)
            VeltaNoConstructionPoint.MouseCapturedConstructionPoint = StretchableInstance.Point1


        Catch ex As Exception
            ' The shared capture state is reset on any failure, so no half-created point stays
            ' captured, and the open call is closed.
            VeltaNoConstructionPoint.ConstructionPointMouseDelta = New Point(0, 0)
            VeltaNoConstructionPoint.MouseCapturedConstructionPoint = Nothing
            CloseGraphicalEditorUserFunctionCall("Error On VeltaNoGraphicalDisplay.InsertNewRail")
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same steps as InsertNewRail with the library's last used wire duct, and it also
    ''' exits when the session has no current library.
    ''' </summary>
    Private Sub InsertNewWireDuct()
        Try

            If Session.GetViewerStatusForFunctionCall("LayoutElement", True) > -1 Then Exit Sub
            If MainVeltaNoGraphicalElement.Session.CurrentLibrary Is Nothing Then Exit Sub
            Dim LastUsedWireDuct As VeltaNoWireDuct = MainVeltaNoGraphicalElement.Session.CurrentLibrary.LastUsedWireDuct

            If LastUsedWireDuct Is Nothing Then Exit Sub

            Dim CurrentLayoutBlock As VeltaNoLayoutBlock = TryCast(MainVeltaNoGraphicalElement, VeltaNoLayoutBlock)
            If CurrentLayoutBlock Is Nothing Then Exit Sub

            LastUsedWireDuct.InternalCopy()
            Dim PastedObjects As List(Of VeltaNoObject) = CurrentLayoutBlock.ParentWorkObject.Paste(True, True, False)
            If PastedObjects Is Nothing OrElse PastedObjects.Count = 0 Then Exit Sub
            Dim PastedWireDuct As VeltaNoWireDuct = TryCast(PastedObjects.Item(0), VeltaNoWireDuct)
            If PastedWireDuct Is Nothing Then Exit Sub
            If PastedWireDuct.ChildrenLayouts.Count = 0 Then Exit Sub

            ' PendingLayouts is replaced, so the pasted duct's first layout is the only one
            ' inserted.
            PendingLayouts = New VeltaNoDictionary
            PendingLayouts.Add(PastedWireDuct.ChildrenLayouts.List(0), "")

            StretchableLayoutItemBeingInserted = InsertPendingLayout(True)
            StretchableLayoutItemBeingInserted.SourceVeltaNoGraphicalObject.InCreation = True
            Dim StretchableInstance As VeltaNoStretchableLayoutInstance = DirectCast(StretchableLayoutItemBeingInserted.SourceVeltaNoGraphicalObject, VeltaNoStretchableLayoutInstance)

            Dim Point1Context As New VeltaNoDictionary(StretchableLayoutItemBeingInserted.GraphicalContext)
            Point1Context.Add(StretchableInstance.Point1, "")
            StretchableInstance.SetPoint1Position(Point1Context, New Point(0, 0))
            RootGraphicalEditorItem.Selected = True

            VeltaNoConstructionPoint.ConstructionPointMouseDelta = New Point(0, 0)
            VeltaNoConstructionPoint.MouseCapturedConstructionPoint = StretchableInstance.Point1


        Catch ex As Exception
            ' Clears the shared capture state and closes the call after any failure.
            VeltaNoConstructionPoint.ConstructionPointMouseDelta = New Point(0, 0)
            VeltaNoConstructionPoint.MouseCapturedConstructionPoint = Nothing
            CloseGraphicalEditorUserFunctionCall("Error On VeltaNoGraphicalDisplay.InsertNewWireDuct")


        End Try
    End Sub


    ''' <summary>
    ''' The preview is drawn only once the stretchable item's layout block has a layout instance.
    ''' </summary>
    Private Sub DrawStretchableLayoutBeingInserted(ByVal GraphicalDisplayGraphics As Graphics)

        If StretchableLayoutItemBeingInserted Is Nothing Then Exit Sub
        If StretchableLayoutItemBeingInserted.SourceLayoutBlock Is Nothing Then Exit Sub
        If StretchableLayoutItemBeingInserted.SourceLayoutBlock.LayoutInstance Is Nothing Then Exit Sub
        StretchableLayoutItemBeingInserted.DrawSelected(Me, GraphicalDisplayGraphics)


    End Sub


    ''' <summary>
    ''' Only the first selected UI item is checked; the result is True when it is a graphical editor
    ''' item whose source is a layout instance.
    ''' </summary>
    Private Function LayoutInstanceSelected() As Boolean
        Dim ParentForm As VeltaNoForm = GetView.ParentVeltaNoForm

        If ParentForm Is Nothing _
        OrElse ParentForm.SelectedVeltaNoUIItems.Count < 1 Then Return False

        Dim SelectedGraphicalElement As VeltaNoGraphicalEditorItem = TryCast(ParentForm.SelectedVeltaNoUIItems.InnerList.Item(0), VeltaNoGraphicalEditorItem)
        If SelectedGraphicalElement Is Nothing Then Return False
        Dim LayoutInstance As VeltaNoLayoutInstance = TryCast(SelectedGraphicalElement.SourceVeltaNoObject, VeltaNoLayoutInstance)
        If LayoutInstance IsNot Nothing Then Return True

        Return False

    End Function


    ''' <summary>
    ''' While text max-width mode is on, the wheel only sets that width. Otherwise the first enabled
    ''' mode wins, in this order: chamfer, rotate, scale, then multi-phase spacing (Shift held while
    ''' inserting a connection with more than one phase). With none of these, the event goes to the
    ''' parent container.
    ''' </summary>
    Public Sub ReactToMouseScroll(ByVal e As System.Windows.Forms.MouseEventArgs) Implements IVeltaNoGraphicalDisplay.ReactToMouseScroll, IVeltaNoScrollableControl.ReactToMouseScroll

        If SetTextMaxWidthEnabled Then
            SetTextMaxWidthWithMouseWheel(e.Delta)

        Else

            Const DefineRectangleCornerSize As Boolean = True

            Select Case True
                Case DefineRectangleCornerSize = ChamferRectangleCornersEnabled
                    ChamferCornersWithMouseWheel(e.Delta)
                Case DefineRectangleCornerSize = RotateEnabled
                    RotateWithMouseWheel(e.Delta)

                Case DefineRectangleCornerSize = ScalingEnabled
                    ScalingWithMouseWheel(e.Delta)
                Case DefineRectangleCornerSize = (ConnectionInsertionPending AndAlso ConnectionMultiPhaseNumber > 1 AndAlso My.Computer.Keyboard.ShiftKeyDown)
                    IncreaseTempMultiPhaseSpacing(e.Delta)
                Case Else
                    If ParentVeltaNoContainer IsNot Nothing _
                         Then ParentVeltaNoContainer.ReactToMouseScroll(e)
            End Select

        End If

    End Sub


#End Region 'Methods

End Class 'VeltaNoGraphicalDisplay
