' Draws and drives the editing surface of a graphical display: a painting pass, the overlays drawn
' on top of the model, and mouse handling for clicks, double-clicks and auto-scroll. Draw is the
' single painting entry point. It renders the root editor item first, then calls the Draw* helpers
' in a fixed order so later overlays sit above earlier ones. The Set* helpers record click-time
' state, such as offsets, the text max-width handle and column resize handles, which later mouse
' moves and paints read. Imported drawings take a separate path: RenderDrawingImport builds the
' drawables once and CalculateTo2DTransform fits them to the client area. FreezeControlDrawing and
' ThawControlDrawing swap a rendered snapshot in and out as the background image.
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
Imports System.Drawing.Drawing2D
Imports System.Math
Imports Microsoft.VisualBasic.CompilerServices

Partial Class VeltaNoGraphicalDisplay
    Inherits PictureBox
    Implements IVeltaNoScrollableControl
    Implements IVeltaNoGraphicalDisplay

    ''' <summary>
    ''' Draws a rubber-band line from each connection point being dragged to where it would land.
    ''' The connection must end at a point of a selected item, must not itself be selected, and must
    ''' still line up after the move.
    ''' </summary>
    Private Sub DrawPrestretchedConnections(GraphicalDisplayGraphics As Graphics)

        If VeltaNoGlobalStuff.Session.StretchConnection = False Then Exit Sub

        Dim CurrentVeltaNoEditorForm As VeltaNoEditorForm

        CurrentVeltaNoEditorForm = GetView.ParentVeltaNoEditorForm
        If (CurrentVeltaNoEditorForm Is Nothing) Then Exit Sub

        ' Both deltas are checked because the drag may move whole items (MouseDelta) or a single
        ' construction point (ConstructionPointMouseDelta).
        If (MouseDelta.IsEmpty AndAlso VeltaNoConstructionPoint.ConstructionPointMouseDelta.IsEmpty) Then Exit Sub

        ' The mouse delta is in model units and is scaled to screen units; for example, MouseDelta
        ' (3,-2) with ZoomRatio 2 gives DeltaPosition (6,-4).
        Dim DeltaPosition As Point = New Point(MouseDelta.X * ZoomRatio, MouseDelta.Y * ZoomRatio)

        For Each CurrentSelectedItemObject As IVeltaNoUIItem In CurrentVeltaNoEditorForm.SelectedVeltaNoUIItems.InnerList
            Dim CurrentGraphicalEditorItem As VeltaNoGraphicalEditorItem
            Dim CurrentVeltaNoConnectionPoint As VeltaNoConnectionPoint

            CurrentGraphicalEditorItem = TryCast(CurrentSelectedItemObject, VeltaNoGraphicalEditorItem)

            If (CurrentGraphicalEditorItem IsNot Nothing) Then
                Dim ConnectionPointList As VeltaNoDictionary

                ConnectionPointList = Nothing

                ' The captured-point test sits inside the item loop, so when a connection point is
                ' captured, the same single-point list is processed once for every selected
                ' graphical item.
                CurrentVeltaNoConnectionPoint = TryCast(VeltaNoConstructionPoint.MouseCapturedConstructionPoint, VeltaNoConnectionPoint)
                Select Case CurrentVeltaNoConnectionPoint IsNot Nothing
                    Case True
                        ' Exit Sub leaves the whole routine, not just this item, so no elastic
                        ' lines are drawn at all while a harness connection point is captured.
                        If (CurrentVeltaNoConnectionPoint.ParentConnectionObject IsNot Nothing) AndAlso (CurrentVeltaNoConnectionPoint.ParentConnectionObject.IsHarness = True) Then
                            Exit Sub
                        End If
                        ' A one-entry dictionary lets the captured point go through the same loop
                        ' as a whole object's points; the empty-string value is not read here.
                        ConnectionPointList = New VeltaNoDictionary
                        ConnectionPointList.Add(CurrentVeltaNoConnectionPoint, "")
                        ' A captured point moves by its own delta, which replaces the item delta
                        ' computed above.
                        DeltaPosition = New Point(VeltaNoConstructionPoint.ConstructionPointMouseDelta.X * ZoomRatio, VeltaNoConstructionPoint.ConstructionPointMouseDelta.Y * ZoomRatio)
                    Case Else
                        If (CurrentGraphicalEditorItem.SourceVeltaNoGraphicalObject IsNot Nothing) Then
                            ConnectionPointList = CurrentGraphicalEditorItem.SourceVeltaNoGraphicalObject.AllSubConnectionPoints
                        Else
                            ' An item without a source graphical object gives an empty list, so
                            ' its inner loop draws nothing.
                            ConnectionPointList = New VeltaNoDictionary
                        End If
                End Select

                For Each CurrentDictionaryEntry As VeltaNoConnectionPoint In ConnectionPointList.List
                    ' Each pair gives the connection and the point at the moving end, and that
                    ' point is where the line starts.
                    For Each ConnectionEntry As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In CurrentDictionaryEntry.GetConnectedConnections(False)
                        Dim CurrentVeltaNoConnection As VeltaNoConnection
                        Dim ParentVeltaNoConnectionPoint As VeltaNoConnectionPoint

                        CurrentVeltaNoConnection = ConnectionEntry.Value
                        ParentVeltaNoConnectionPoint = ConnectionEntry.Key

                        ' Connections that are selected move with the selection and need no
                        ' elastic preview.
                        If (CurrentVeltaNoEditorForm.SelectedVeltaNoUIItems.ContainsVeltaNoObject(CurrentVeltaNoConnection) = False) Then
                            If (CurrentVeltaNoConnection.IsLinedUpWithRequiredDelta(ParentVeltaNoConnectionPoint, DeltaPosition) = True) Then
                                Dim Point1 As Point

                                ' The start point is the connection point's displayed position
                                ' inside the root object, converted to display coordinates.
                                Point1 = RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(ParentVeltaNoConnectionPoint.DisplayedPosition(RootGraphicalEditorItem.SourceVeltaNoGraphicalObject, False, True, 0), False)
                                ' Point is a value type, so Point2 is a separate copy and
                                ' offsetting it leaves Point1 unchanged.
                                Dim Point2 As New Point(Point1.X, Point1.Y)
                                Point2.Offset(DeltaPosition)
                                GraphicalDisplayGraphics.DrawLine(ElasticPen, Point1, Point2)
                            End If
                        End If
                    Next
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Removes one pending-layout entry, checking for Nothing and for an empty collection so Remove
    ''' is only called when there is something to take out.
    ''' </summary>
    Private Sub DecreasePendingayouts()
        If (PendingLayouts IsNot Nothing) AndAlso (PendingLayouts.Count > 0) Then
            PendingLayouts.Remove(0)
        End If
    End Sub

    ''' <summary>
    ''' Splits the list block or list header that the editor form has marked for splitting, at the
    ''' last scaled mouse position, inside a named user function call.
    ''' </summary>
    Private Sub SplitListBlock()

        Dim CurrentVeltaNoEditorForm As VeltaNoEditorForm

        CurrentVeltaNoEditorForm = GetView.ParentVeltaNoEditorForm
        If (CurrentVeltaNoEditorForm Is Nothing) Then Exit Sub
        If (CurrentVeltaNoEditorForm.ListBlockToSplit Is Nothing) Then Exit Sub

        ' The start call here is matched by CloseGraphicalEditorUserFunctionCall with the same
        ' name at the end; every path past the early exits reaches both.
        VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("SplitListBlock", True)

        Dim CurrentListHeader As VeltaNoListHeader
        Dim CurrentListBlock As VeltaNoListBlock

        CurrentListHeader = TryCast(CurrentVeltaNoEditorForm.ListBlockToSplit, VeltaNoListHeader)
        CurrentListBlock = TryCast(CurrentVeltaNoEditorForm.ListBlockToSplit, VeltaNoListBlock)
        ' Select Case True takes the first true case, so an object that casts to both types is
        ' split as a header.
        Select Case True
            Case CurrentListHeader IsNot Nothing
                CurrentListHeader.Split(MainVeltaNoGraphicalObject, LastScaledMousePosition)
                ' After a split, every header in the linked group resets its cached values so
                ' sizes and positions are recomputed, not just the header that was split.
                For Each CurrentVeltaNoBaseObject As VeltaNoBaseObject In CurrentListHeader.GetLinkedHeaderGroup(Nothing).List
                    Dim CurrentHeader As VeltaNoListHeader

                    CurrentHeader = CurrentVeltaNoBaseObject
                    CurrentHeader.ResetCashedValues(False, Nothing)
                Next
            Case CurrentListBlock IsNot Nothing
                CurrentListBlock.Split(MainVeltaNoGraphicalObject, LastScaledMousePosition)
                ' The block case does the same for every block in its list-block group.
                For Each CurrentVeltaNoBaseObject As VeltaNoBaseObject In CurrentListBlock.GetListBlockGroup(Nothing).List
                    Dim CurrentGroupListBlock As VeltaNoListBlock

                    CurrentGroupListBlock = CurrentVeltaNoBaseObject
                    CurrentGroupListBlock.ResetCashedValues(False, Nothing)
                Next
        End Select

        CloseGraphicalEditorUserFunctionCall("SplitListBlock")

    End Sub

    ''' <summary>
    ''' Draws snap-alignment axes while an operation that uses snapping is under way. It does
    ''' nothing when axis snapping is off, in the editor's main view, or when nothing is pending.
    ''' </summary>
    Private Sub DrawAlignedAxis(GraphicalDisplayGraphics As Graphics)
        If VeltaNoGlobalStuff.Session.ExtensionAxisSnap = False Then Exit Sub

        Dim CurrentVeltaNoEditorForm As VeltaNoEditorForm
        Dim RelevantGraphicalContext As VeltaNoDictionary

        CurrentVeltaNoEditorForm = GetView.ParentVeltaNoEditorForm
        If (CurrentVeltaNoEditorForm Is Nothing) Then Exit Sub

        If (GetView Is CurrentVeltaNoEditorForm.MainView) Then Exit Sub

        RelevantGraphicalContext = GetRelevantGraphicalContextForAdjustedMousePosition()

        Dim ControlMousePosition As Point

        ControlMousePosition = New Point
        Dim PendingOperation As Boolean
        PendingOperation = False
        ' Any one of the three conditions is enough, so this Select Case acts as an Or over an
        ' active idle function, a pending layout and a relevant graphical context.
        Select Case True
            Case CurrentVeltaNoEditorForm.ActiveIdleFunction.Trim <> ""
                PendingOperation = True
            Case LayoutPending
                PendingOperation = True
            Case RelevantGraphicalContext IsNot Nothing
                PendingOperation = True
        End Select
        If PendingOperation = False Then Exit Sub

        If RootGraphicalEditorItem.SourceVeltaNoGraphicalElement Is Nothing Then Exit Sub

        ' An empty collector means no axes to draw, so the call is skipped.
        If RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.SnapAxisCollector.Count = 0 Then Exit Sub

        RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.SnapAxisCollector.DrawAlignedAxis(RootGraphicalEditorItem.SourceVeltaNoGraphicalElement, GraphicalDisplayGraphics, ZoomRatio, OffSet, LastScaledMousePosition, RelevantGraphicalContext, MouseDelta, RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.GetCurrentOffset(ZoomRatio, New Point))

    End Sub

    ''' <summary>
    ''' Stores the distance from the moved object's position to the point where the drag started,
    ''' both in scaled units. Moves can then keep the object at the same offset from the cursor. For
    ''' example, a scaled click at (120,80) on an object at (100,50) stores (20,30).
    ''' </summary>
    Private Sub SetMouseOffSetWithMovedObjectPosition(ClickedItem As VeltaNoGraphicalEditorItem)

        ' Without an element or a graphical context there is no object position, so the offset is
        ' reset to (0,0).
        If (ClickedItem Is Nothing) OrElse (ClickedItem.SourceVeltaNoGraphicalElement Is Nothing) Then MouseOffSetWithMovedObjectPosition = New Point : Exit Sub
        If ClickedItem.GraphicalContext Is Nothing Then MouseOffSetWithMovedObjectPosition = New Point : Exit Sub

        Dim ClickObjectPosition As Point = ClickedItem.SourceVeltaNoGraphicalElement.GetContextPosition(ClickedItem.GraphicalContext, False, 0)
        Dim ScaledClickPosition As Point = Me.RootGraphicalEditorItem.GetScaledMousePosition(MousePositionBeforeClickAndDrag, False)
        MouseOffSetWithMovedObjectPosition = New Point(ScaledClickPosition.X - ClickObjectPosition.X, ScaledClickPosition.Y - ClickObjectPosition.Y)

    End Sub

    ''' <summary>
    ''' Draws the max-width marker of the selected text object when max-width editing is on.
    ''' </summary>
    Private Sub DrawMaxWidthForSelectedText(GraphicalDisplayGraphics As Graphics)

        If SetTextMaxWidthEnabled = False Then Exit Sub

        Dim CurrentVeltaNoEditorForm As VeltaNoEditorForm

        CurrentVeltaNoEditorForm = GetView.ParentVeltaNoEditorForm
        If (CurrentVeltaNoEditorForm Is Nothing) Then Exit Sub

        Dim CurrentTextObject As VeltaNoTextObject

        CurrentTextObject = CurrentVeltaNoEditorForm.GetSelectedTextObject()
        If CurrentTextObject Is Nothing Then Exit Sub

        Dim CurrentItem As VeltaNoGraphicalEditorItem

        ' The marker is drawn in the graphical context of the first selected item.
        CurrentItem = TryCast(CurrentVeltaNoEditorForm.SelectedVeltaNoUIItems.InnerList(0), VeltaNoGraphicalEditorItem)
        CurrentTextObject.DrawMaxWidth(CurrentItem.GraphicalContext, GraphicalDisplayGraphics, ZoomRatio, False, Me.BackColor, OffSet, RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.GetCurrentOffset(ZoomRatio, New Point), True)

    End Sub

    ''' <summary>
    ''' Chooses the root editor item used when the display shows a work object in preview, that is,
    ''' when no main graphical element is set.
    ''' </summary>
    Private Sub SetPreview()

        Dim CurrentWorkObject As VeltaNoWorkObject

        If MainVeltaNoGraphicalElement IsNot Nothing Then Exit Sub

        CurrentWorkObject = TryCast(SourceVeltaNoObject, VeltaNoWorkObject)
        If CurrentWorkObject IsNot Nothing Then
            Select Case True
                ' A work object with an image, or a root object, shown in a non-modal form gets no
                ' root item. If the form is modal, the code falls through to the navigation check
                ' below.
                Case CurrentWorkObject.HasImageDefined = True OrElse CurrentWorkObject.IsRootObject
                    If Me.GetView IsNot Nothing Then
                        If (Me.GetView.ParentVeltaNoForm IsNot Nothing) AndAlso (Me.GetView.ParentVeltaNoForm.Modal = False) Then
                            Me._RootGraphicalEditorItem = Nothing
                            Exit Sub
                        End If
                    End If
            End Select

            Dim CurrentNavigationGraphicalElement As VeltaNoGraphicalElement

            CurrentNavigationGraphicalElement = Nothing
            If CurrentWorkObject.NavigationObjects.Count > 0 Then
                ' Only the first navigation object is used to find the top-level object to show.
                CurrentNavigationGraphicalElement = TryCast(CurrentWorkObject.NavigationObjects.List(0), VeltaNoGraphicalElement)
            End If

            Dim CheckForNewRootObject As Boolean
            CheckForNewRootObject = False
            If CurrentWorkObject.NavigationObjects.Count > 0 Then
                ' The root item is rebuilt only when it is missing, has no source, or shows a
                ' different top-level object than the first navigation object. Otherwise the
                ' current item is kept across calls.
                Select Case True
                    Case Me._RootGraphicalEditorItem Is Nothing
                        CheckForNewRootObject = True
                    Case Me._RootGraphicalEditorItem.SourceVeltaNoGraphicalObject Is Nothing
                        CheckForNewRootObject = True
                    Case Me._RootGraphicalEditorItem.SourceVeltaNoGraphicalObject IsNot CurrentNavigationGraphicalElement.TopLevelParentGraphicalObject
                        CheckForNewRootObject = True
                End Select
            End If
            If CheckForNewRootObject = True Then
                Dim CurrentWorkBlock As VeltaNoWorkBlock

                CurrentWorkBlock = TryCast(CurrentNavigationGraphicalElement, VeltaNoWorkBlock)
                ' A work block marked as a representation block gets no root item; any other
                ' element gets a new item on its top-level parent.
                If (CurrentWorkBlock Is Nothing) OrElse (CurrentWorkBlock.RepresentationBlock = False) Then
                    Me._RootGraphicalEditorItem = New VeltaNoGraphicalEditorItem(CurrentNavigationGraphicalElement.TopLevelParentGraphicalObject, Me, Nothing)
                Else
                    Me._RootGraphicalEditorItem = Nothing
                End If
            End If
            Exit Sub
        End If

        ' A source that is not a work object leaves the display with no root item.
        Me._RootGraphicalEditorItem = Nothing

    End Sub

    ''' <summary>
    ''' Records the display position of a clicked layout instance. With several items selected the
    ''' stored position is first reset to (0,0), but a clicked layout instance still overwrites it.
    ''' </summary>
    Private Sub SetSelectedLayoutAbsolutePosition(ClickedObject As VeltaNoGraphicalEditorItem)
        If GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count > 1 Then Me.SelectedLayoutInstanceAbsolutePosition = New Point
        Dim LayoutInstance = TryCast(ClickedObject.SourceVeltaNoObject, VeltaNoLayoutInstance)
        If LayoutInstance IsNot Nothing Then
            Dim LayoutDisplayedPosition As Point

            LayoutDisplayedPosition = LayoutInstance.GetContextPosition(ClickedObject.GraphicalContext, False, 0)
            Me.SelectedLayoutInstanceAbsolutePosition = Me.RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(LayoutDisplayedPosition, True)
        End If
    End Sub

    ''' <summary>
    ''' With exactly one selection, a click on a text object's max-width handle records the item,
    ''' the mouse position and the current max width as the starting values for a width drag.
    ''' </summary>
    Private Sub SetCurrentSelectedTextObject(ClickedObject As VeltaNoGraphicalEditorItem, ScaledMousePosition As Point)
        ' Any count other than one clears the handle. A clicked object that is not a text object
        ' leaves the earlier value in place.
        If GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count <> 1 Then
            Me.SelectedTextFromMaxWidthCorner = Nothing
        Else
            Dim TextObject = TryCast(ClickedObject.SourceVeltaNoObject, VeltaNoTextObject)
            If TextObject IsNot Nothing Then
                If TextObject.IsMouseOverMaxWidthHandle(ClickedObject.GraphicalContext, ScaledMousePosition) = True Then
                    Me.SelectedTextFromMaxWidthCorner = ClickedObject
                    Me.MousePositionOnSelectedTextFromMaxWidthCorner = ScaledMousePosition
                    Me.CurrentSelectedMaxWidth = Me.SelectedTextFromMaxWidthCorner.SourceTextObject.MaxWidth
                Else
                    Me.SelectedTextFromMaxWidthCorner = Nothing
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds the list-block column whose resize handle is under the mouse. The session value is
    ''' cleared first so a click elsewhere never keeps an old handle.
    ''' </summary>
    Private Sub SetCurrentListBlockColumnResizeHandle(ClickedObject As VeltaNoGraphicalEditorItem, ScaledMousePosition As Point)
        VeltaNoGlobalStuff.Session.SelectedListBlockColumnResizeHandle = Nothing
        If GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count <> 1 Then Exit Sub
        Dim CurrentListBlock = TryCast(ClickedObject.SourceVeltaNoObject, VeltaNoListBlock)
        If CurrentListBlock IsNot Nothing Then
            For Each CurrentColumn As VeltaNoListBlockColumn In CurrentListBlock.Columns.List
                ' The first matching column wins, and the repaint shows the selected handle.
                If CurrentColumn.IsMouseOverResizeHandle(ClickedObject.GraphicalContext, ScaledMousePosition) = True Then
                    VeltaNoGlobalStuff.Session.SelectedListBlockColumnResizeHandle = CurrentColumn.ResizeHandle
                    Me.Invalidate()
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the rubber-band rectangle in display coordinates, normalised by
    ''' GetRectangleFromTwoPoints so it works whichever way the mouse was dragged.
    ''' </summary>
    Private Function GetSelectionRectangle() As Rectangle

        Select Case True
            ' During association block insertion with exactly one point placed, the rectangle
            ' starts at that point (converted from model coordinates) instead of the first stored
            ' corner.
            Case (AssociationBlockInsertionPending = True) AndAlso (AssociationBlockInsertionPoints.Count = 1)
                Return GetRectangleFromTwoPoints(RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(AssociationBlockInsertionPoints(0), True), Me.SelectionRectangleSecondCornerPosition.Coordinates, True)
            Case Else
                Return GetRectangleFromTwoPoints(Me.SelectionRectangleFirstCornerPosition.Coordinates, Me.SelectionRectangleSecondCornerPosition.Coordinates, True)
        End Select

    End Function

    ''' <summary>
    ''' Prepares an imported drawing for display; without an imported drawing the control is shown
    ''' disabled instead.
    ''' </summary>
    Private Sub RenderDrawingImport()
        Dim CurrentDrawing As VeltaNoDrawingImport

        CurrentDrawing = TryCast(SourceVeltaNoObject, VeltaNoDrawingImport)
        If CurrentDrawing Is Nothing Then ShowDisabled() : Exit Sub

        ' To get the best results, use a black background 
        Me.BackColor = Color.Black
        ' The GDI classes were designed for 3D model data, but also work fine for 2D drawings 
        CurrentGdiGraphics3D = New WW.Cad.Drawing.GDI.GDIGraphics3D(WW.Cad.Drawing.GraphicsConfig.BlackBackgroundCorrectForBackColor)
        ' Setup the data 
        CurrentGdiGraphics3D.CreateDrawables(CurrentDrawing.Model)
        ' Calculate the bounding box of all entities 
        ModelBounds = New WW.Math.Bounds3D()
        ' The bounding box is filled in place into ModelBounds using ModelTransform, and the 2D
        ' transform fitted to it must be computed afterwards.
        CurrentGdiGraphics3D.BoundingBox(ModelBounds, ModelTransform)
        CalculateTo2DTransform()
    End Sub

    ''' <summary>
    ''' Maps the model bounds onto the client area: Corner1 to (0, Height), Corner2 to (Width, 0),
    ''' and the centre to the client centre, so model Y grows upward on screen. The result is
    ''' combined with ModelTransform. It has to run again whenever ClientSize changes, and it does
    ''' nothing before bounds exist.
    ''' </summary>
    Private Sub CalculateTo2DTransform()
        If (ModelBounds IsNot Nothing) Then
            Dim NewTo2DTransform As WW.Math.Matrix4D

            NewTo2DTransform = WW.Cad.Base.DxfUtil.GetScaleTransform(Me.ModelBounds.Corner1, Me.ModelBounds.Corner2, Me.ModelBounds.Center, New WW.Math.Point3D(0, Me.ClientSize.Height, 0), New WW.Math.Point3D(Me.ClientSize.Width, 0, 0), New WW.Math.Point3D(Me.ClientSize.Width / 2, Me.ClientSize.Height / 2, 0))
            Me.CurrentGdiGraphics3D.To2DTransform = NewTo2DTransform * Me.ModelTransform
        End If
    End Sub

    ''' <summary>
    ''' Renders the current view into a bitmap and shows it as the background image, so the control
    ''' shows a still picture until ThawControlDrawing removes it.
    ''' </summary>
    Public Sub FreezeControlDrawing() Implements IVeltaNoScrollableControl.FreezeControlDrawing
        If Enabled = False Then Exit Sub ' just in case

        ' The bitmap is one pixel taller than the control.
        Dim CurrentBitMap As New Bitmap(Me.Width, Me.Height + 1)
        Dim GraphicalDisplayGraphics As Graphics
        GraphicalDisplayGraphics = Graphics.FromImage(CurrentBitMap)
        'make sure the drawing area is empty
        GraphicalDisplayGraphics.FillRectangle(BackColorBrush, Me.DisplayRectangle)
        ' Coordinates are not inverted while drawing into the bitmap; the vertical flip below
        ' gives the same orientation as an inverted on-screen paint.
        Draw(GraphicalDisplayGraphics, True)
        GraphicalDisplayGraphics.Dispose()
        'flip the bitmap vertically
        CurrentBitMap.RotateFlip(RotateFlipType.RotateNoneFlipY)
        Me.BackgroundImageLayout = ImageLayout.None
        ' The old background image is disposed only after the new one is assigned, so the control
        ' never holds a disposed image.
        Dim PreviousBackgroundImage As Image = Me.BackgroundImage
        Me.BackgroundImage = CurrentBitMap
        If PreviousBackgroundImage IsNot Nothing Then PreviousBackgroundImage.Dispose()
    End Sub

    ''' <summary>
    ''' Removes the frozen snapshot and disposes it, so the control's normal painting shows again.
    ''' </summary>
    Public Sub ThawControlDrawing() Implements IVeltaNoScrollableControl.ThawControlDrawing
        If Enabled = False Then Exit Sub  ' just in case
        Dim CurrentBitMap As Image

        CurrentBitMap = Me.BackgroundImage
        Me.BackgroundImage = Nothing
        If CurrentBitMap IsNot Nothing Then CurrentBitMap.Dispose()
    End Sub

    ''' <summary>
    ''' Paints the whole display: the root item first, then every overlay in order, with the grid
    ''' last. An exception in any step ends the rest of this pass without being raised.
    ''' </summary>
    Private Sub Draw(GraphicalDisplayGraphics As Graphics, Optional ByVal DontInvertCoordinates As Boolean = False)
        If VeltaNoThreadingProcess.ThreadingInProcess = True Then Exit Sub
        If Me.GetView IsNot Nothing Then
            Dim CurrentVeltaNoEditorForm As VeltaNoEditorForm

            CurrentVeltaNoEditorForm = Me.GetView.ParentVeltaNoEditorForm
            If CurrentVeltaNoEditorForm IsNot Nothing Then
                If CurrentVeltaNoEditorForm.IsAutomaticallyOpeningViews Then Exit Sub
            End If
        End If
        If Me.SourceVeltaNoObject Is Nothing Then Exit Sub 'just in case
        ' An invalid source is refreshed once. If it is still invalid or gone, nothing is painted.
        If SourceVeltaNoObject.IsValid(False, False) = False Then
            SourceVeltaNoObject = SourceVeltaNoObject.RefreshObject()
            If SourceVeltaNoObject Is Nothing OrElse SourceVeltaNoObject.IsValid(False, False) = False Then Exit Sub 'object has disappeared or association with drawing has been lost
        End If
        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
        Try
            If Enabled Then
                ' An imported drawing is drawn only through the CAD graphics object, and none of
                ' the overlays below are painted for it.
                If Me.SourceVeltaNoDrawingImport IsNot Nothing Then
                    If Me.CurrentGdiGraphics3D IsNot Nothing Then
                        Me.CurrentGdiGraphics3D.Draw(GraphicalDisplayGraphics, Me.DisplayRectangle)
                        Exit Sub
                    End If
                End If

                If DontInvertCoordinates = False Then InvertGraphicsCoordinates(GraphicalDisplayGraphics)
                ' Painting stops at zoom 0 because positions are scaled by ZoomRatio.
                If Me.ZoomRatio = 0 Then Exit Sub
                ' Assigning BackColor raises BackColorChanged, which rebuilds the selection brush,
                ' so the assignment is made only when the environment colour differs.
                If (Me.BackColor <> VeltaNoGlobalStuff.Session.Environment(True).BackColor) Then
                    Me.BackColor = VeltaNoGlobalStuff.Session.Environment(True).BackColor
                End If
                RootGraphicalEditorItem.Draw(GraphicalDisplayGraphics)
                Me.DrawMouseOverObject(GraphicalDisplayGraphics)
                Me.DrawSelectedObjects(GraphicalDisplayGraphics)
                Me.DrawMouseOverConstructionPoint(GraphicalDisplayGraphics)
                Me.DrawNavigationObject(GraphicalDisplayGraphics)
                Me.DrawRotateIconIfNeeded(GraphicalDisplayGraphics)
                DrawObjectsToPasteIfNeeded(GraphicalDisplayGraphics)
                ' Blocks waiting to be inserted and the cross cursor are left out while a zoom is
                ' in progress.
                If Me.ParentVeltaNoContainer.ZoomInProcess = False Then
                    Me.DrawGraphicalBlocksToInsertIfNeeded(GraphicalDisplayGraphics)
                End If
                DrawListBlockBeingInserted(GraphicalDisplayGraphics)
                If Me.ParentVeltaNoContainer.ZoomInProcess = False Then
                    If Me.DrawCross = True And Me.MouseOverGraphicDisplay = True Then Me.DrawCrossCursor(GraphicalDisplayGraphics, Me.CurrentMousePosition)
                End If
                If ShouldSelectionRectangleBeDrawn() = True AndAlso Me.SelectionRectangleSecondCornerPosition IsNot Nothing Then
                    Dim CurrentRectangle As Rectangle

                    CurrentRectangle = GetSelectionRectangle()
                    ' A zero-width or zero-height rectangle, as from a click without a drag, is
                    ' not drawn.
                    If CurrentRectangle.Width > 0 And CurrentRectangle.Height > 0 Then
                        GraphicalDisplayGraphics.DrawRectangle(SelectionRectanglePen, CurrentRectangle)
                    End If
                End If
                DrawHighlightedObjects(GraphicalDisplayGraphics)
                DrawOPRInsertionCircle(GraphicalDisplayGraphics)
                DrawGraphicalObjectToImplementIfRequired(GraphicalDisplayGraphics)
                DrawPendingLayout(GraphicalDisplayGraphics)

                Me.DrawOrientingConnectionProcess(GraphicalDisplayGraphics)
                Me.DrawElasticIfNeeded(GraphicalDisplayGraphics, Me.CurrentMousePosition)
                Me.DrawLayoutReferenceCrossIfRequired(GraphicalDisplayGraphics)
                Me.DrawStretchableLayoutBeingInserted(GraphicalDisplayGraphics)
                DrawListBlockBeingSplit(GraphicalDisplayGraphics)
                DrawPrestretchedConnections(GraphicalDisplayGraphics)
                DrawAlignedAxis(GraphicalDisplayGraphics)
                DrawMaxWidthForSelectedText(GraphicalDisplayGraphics)
                Me.DrawGridIfRequired(GraphicalDisplayGraphics)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Auto-scroll is wanted only while the mouse is outside the control and items are selected, or
    ''' a connection with at least one placed point is being inserted.
    ''' </summary>
    Private Function ShouldAutoScroll() As Boolean
        Select Case True
            Case DisplayRectangle.Contains(CurrentAbsoluteMousePosition)
                Return False
            Case AreGraphicalItemsSelected()
                Return True
            Case (ConnectionInsertionPending = True) And (ConnectionInsertionPoints.Count > 0)
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Starts the scroll timer when auto-scroll applies. Otherwise it stops the timer and clears
    ''' the delta.
    ''' </summary>
    Private Sub InitialiseAutoScrollIfRequired()
        If (ShouldAutoScroll() = False) Then
            AutoScrollDelta = 0
            ScrollTimer.Stop()
        Else
            ScrollTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Runs on each scroll tick: it moves OffSet 40 units toward the side the mouse has left and
    ''' repaints. The timer is stopped during the update and started again afterwards.
    ''' </summary>
    Private Sub AutoScrollIfRequired()
        Select Case ShouldAutoScroll()
            Case False
                ScrollTimer.Stop()
                AutoScrollDelta = 0
            Case Else
                Dim ScrollDelta As Point

                ScrollTimer.Stop()
                Select Case True
                    ' The Y signs are opposite to the X signs. For example, a mouse at (-5, 300)
                    ' on a control 200 high gives a delta of (40, 40), so an OffSet of (10,20)
                    ' becomes (50,60).
                    Case CurrentAbsoluteMousePosition.X < 0
                        ScrollDelta.X = 40
                    Case CurrentAbsoluteMousePosition.X > Width
                        ScrollDelta.X = -40
                End Select
                Select Case True
                    Case CurrentAbsoluteMousePosition.Y < 0
                        ScrollDelta.Y = -40
                    Case CurrentAbsoluteMousePosition.Y > Height
                        ScrollDelta.Y = 40
                End Select

                OffSet = New Point(OffSet.X + ScrollDelta.X, OffSet.Y + ScrollDelta.Y)
                Invalidate()
                ScrollTimer.Start()
        End Select
    End Sub

    ''' <summary>
    ''' Keeps the container area the same colour as the display, and rebuilds the selection brush in
    ''' the inverted colour so selections stay visible on the new background.
    ''' </summary>
    Private Sub VeltaNoGraphicalDisplay_BackColorChanged(sender As Object, e As EventArgs) Handles Me.BackColorChanged

        If ParentVeltaNoContainer IsNot Nothing Then
            Me.ParentVeltaNoContainer.RealArea.BackColor = Me.BackColor
            ' The old brush is disposed before it is replaced so its GDI handle is released.
            If _SelectionBrush IsNot Nothing Then _SelectionBrush.Dispose()
            _SelectionBrush = New SolidBrush(VeltaNoGraphicalElement.GetInvertedColor(Me.BackColor))
        End If

    End Sub

    ''' <summary>
    ''' Releases the GDI pens and brushes this display owns and drops its references to the source
    ''' object and root item.
    ''' </summary>
    Private Sub VeltaNoGraphicalDisplay_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed

        If _SelectionBrush IsNot Nothing Then _SelectionBrush.Dispose()
        If _StandardSelectionRectanglePen IsNot Nothing Then _StandardSelectionRectanglePen.Dispose()
        If _DarkModeSelectionRectanglePen IsNot Nothing Then _DarkModeSelectionRectanglePen.Dispose()

        If _StandardElasticPen IsNot Nothing Then _StandardElasticPen.Dispose()
        If _DarkModeElasticPen IsNot Nothing Then _DarkModeElasticPen.Dispose()

        _SourceVeltaNoObject = Nothing
        _RootGraphicalEditorItem = Nothing

        If BackColorBrush IsNot Nothing Then BackColorBrush.Dispose()
        If GridBrush IsNot Nothing Then GridBrush.Dispose()

    End Sub

    ''' <summary>
    ''' Left and middle clicks, when no pan occurred, add a construction point while a drawing
    ''' object is being created. A right click while inserting a connection removes the last placed
    ''' point instead.
    ''' </summary>
    Private Sub VeltaNoGraphicalDisplay_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick
        Try
            If Me.SourceVeltaNoDrawingImport IsNot Nothing Then Exit Sub
            If VeltaNoThreadingProcess.ThreadingInProcess = True Then Exit Sub
            If Me.SourceVeltaNoDrawingImport IsNot Nothing Then Exit Sub

            If Me.GetView Is Nothing Then Exit Sub
            If Me.GetView.ParentVeltaNoEditorForm Is Nothing Then Exit Sub

            If (PanOccured = False) AndAlso (Me.GetView.ParentVeltaNoEditorForm.DrawingObjectCreationPending IsNot Nothing) And (e.Button <> Windows.Forms.MouseButtons.Right) Then
                DrawCross = False
                AddConstructionPointToObject(PreviousMousePosition)
            Else
                If (e.Button = MouseButtons.Right) AndAlso (Me.ConnectionInsertionPending = True) AndAlso (PanOccured = False) Then
                    If Me.ConnectionInsertionPoints.Count > 0 Then
                        Me.ConnectionInsertionPoints.Remove(Me.ConnectionInsertionPoints(Me.ConnectionInsertionPoints.Count - 1))
                        ' When the last point is removed, the start point is placed again at the
                        ' mouse position before the move, so the insertion always keeps at least
                        ' one point.
                        If Me.ConnectionInsertionPoints.Count = 0 Then Me.AddConnectionInsertionPoint(Me.RootGraphicalEditorItem.GetScaledMousePosition(Me.MousePositionBeforeMove, True))
                    End If

                    ' The cursor position is reset to the adjusted pre-move location so the
                    ' elastic line redraws from a known place.
                    Me.CurrentMousePosition = Me.GetAdjustedMouseLocation(Me.MousePositionBeforeMove)
                    Invalidate()
                    Exit Sub
                End If

            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' A middle double-click zooms to show everything. A double-click while creating an object with
    ''' an open-ended point count finishes that object. Other double-clicks go to the ribbon
    ''' template.
    ''' </summary>
    Private Sub VeltaNoGraphicalDisplay_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles Me.MouseDoubleClick

        Try
            If VeltaNoThreadingProcess.ThreadingInProcess = True Then Exit Sub
            If Me.SourceVeltaNoDrawingImport IsNot Nothing Then Exit Sub

            If e.Button = MouseButtons.Middle Then
                If Me.ParentVeltaNoContainer IsNot Nothing Then Me.ParentVeltaNoContainer.GradualZoomAll()
            End If
            ' A negative NumberOfConstructionPointForCreation marks creation that has no fixed
            ' number of points and ends by double-click.
            If (Me.ObjectInCreation IsNot Nothing) And (Me.NumberOfConstructionPointForCreation < 0) Then
                Dim LastConstructionPoint As VeltaNoConstructionPoint

                ' The last construction point is deleted when the object is finished.
                LastConstructionPoint = Me.ObjectInCreation.ConstructionPoints.List(Me.ObjectInCreation.ConstructionPoints.Count - 1)
                LastConstructionPoint.DeleteObject(True, True, False, False)
                VeltaNoConstructionPoint.MouseCapturedConstructionPoint = Nothing
                Me.InitialObjectInCreationConstructionPointsCreated = False
                With Me.ObjectInCreation
                    Me.NumberOfConstructionPointForCreation = 0
                    .ResetInCreation(Nothing)
                    ' Holding Shift while finishing closes the shape.
                    If My.Computer.Keyboard.ShiftKeyDown = True Then
                        .Closed = True
                    End If
                    ' The active drawing ribbon item runs again so the next object can be started
                    ' straight away.
                    Me.GetView.ExecuteFunctionCall(Me.GetView.ParentVeltaNoForm.ActiveDrawingObjectRibbonItem, False)
                    Invalidate()
                End With
            Else
                Select Case True
                    ' A double-click on empty space reaches the ribbon template only in the
                    ' editor's main view, while a double-click on an item reaches it in every
                    ' view.
                    Case Me.MouseOverItem Is Nothing
                        Dim CurrentVeltaNoEditorForm As VeltaNoEditorForm

                        CurrentVeltaNoEditorForm = Me.GetView.ParentVeltaNoEditorForm
                        If CurrentVeltaNoEditorForm IsNot Nothing Then
                            If Me.GetView Is CurrentVeltaNoEditorForm.MainView Then
                                Me.GetView.ParentVeltaNoForm.FormRibbon.RibbonTemplate.ExecuteDoubleClick()
                            End If
                        End If
                    Case Else
                        Me.GetView.ParentVeltaNoForm.FormRibbon.RibbonTemplate.ExecuteDoubleClick()
                End Select
            End If

        Catch ex As Exception
        End Try

    End Sub

End Class
