' Turns mouse clicks on the graphical display into editing actions. Clicks are collected into
' point lists such as ConnectionInsertionPoints, AssociationBlockInsertionPoints and UserClicks.
' Once enough clicks are in, the code inserts connections or association blocks, places cable
' indicators, moves connection texts, aligns selected objects or drops symbols where a drawn line
' crosses connections. Each action is framed by a session user function call, and
' CloseGraphicalEditorUserFunctionCall or ResetAllIdleFunctions clears the shared click state so
' the next action starts clean. Zoom, offset and grid-drawing helpers map between display pixels
' and model coordinates.
Imports System.Drawing.Drawing2D
Imports System.Linq
Imports System.Windows.Forms
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces

Partial Public Class VeltaNoGraphicalDisplay : Inherits PictureBox : Implements IVeltaNoScrollableControl, IVeltaNoGraphicalDisplay

#Region "Properties"

#End Region


#Region "Functions"

#Region "Inserting Thumbnails"
    ''' <summary>
    ''' Handles one click of a connection insertion. A one-phase connection needs two clicks.
    ''' Multi-phase connections collect four adjusted points before inserting. Any exception still
    ''' closes the session call so the editor does not stay in a half-open state.
    ''' </summary>
    Private Sub AddConnectionInsertionPoint(RelativeAdjustedMousePosition As Point)
        Try
            Dim MultiPhaseRibbonItem = GetView.ParentVeltaNoEditorForm.MainEditorContainer.LibraryEditor.MultiPhaseItem
            If MultiPhaseRibbonItem Is Nothing Then Exit Sub
            Select Case MultiPhaseRibbonItem.FunctionCall
                Case "OnePhaseConnection"
                    ConnectionInsertionPoints.Add(RelativeAdjustedMousePosition)
                    ' The second click completes the segment; the two stored points become Point1
                    ' and Point2 of the new connection.
                    If ConnectionInsertionPoints.Count = 2 Then
                        Dim ResultConnection = InsertConnectionThumbnail()
                        CloseGraphicalEditorUserFunctionCall("Insert connection")

                        ' Decides whether to chain. If the end click landed on a connection whose
                        ' Point1 is free, only the start point is dropped. The end point then
                        ' becomes the start of the next segment, so a third click draws a
                        ' continuing connection.
                        Dim DetectedConnection = GetConnectionAtPosition(RelativeAdjustedMousePosition)
                        Select Case True
                            Case DetectedConnection Is Nothing, DetectedConnection.IsPoint1Connected
                                ConnectionInsertionPoints.Clear()
                            Case Else
                                ConnectionInsertionPoints.Remove(ConnectionInsertionPoints(0))
                        End Select
                    End If
                Case Else
                    ' The new point is not the raw click. It is adjusted against the points
                    ' already collected, so the phases stay parallel and spaced.
                    ConnectionInsertionPoints.Add(RootGraphicalEditorItem.GetMultiPhaseConnectionInsertionPoint(ConnectionInsertionPoints, RelativeAdjustedMousePosition))
                    Select Case ConnectionInsertionPoints.Count
                        Case 1
                            ' The spacing delta from a previous multi-phase run must not carry
                            ' over into a new one.
                            TempDeltaMultiPhaseSpacing = 0
                        Case 4
                            VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("InsertMultiphaseConnection")

                            ' The final coordinates are read in pairs, (0,1), (2,3) and so on, and
                            ' each pair becomes one phase connection. They are measured from the
                            ' bottom edge, so Y is flipped with Height - Y; with Height 600 an
                            ' absolute Y of 100 becomes display Y 500.
                            Dim AbsoluteMultiPhaseCoordinates As List(Of Point) = GetFinalMultiPhaseCoordinates()
                            For i = 0 To AbsoluteMultiPhaseCoordinates.Count - 1 Step 2
                                InsertConnectionThumbnail(New Point(AbsoluteMultiPhaseCoordinates(i).X, Height - AbsoluteMultiPhaseCoordinates(i).Y), New Point(AbsoluteMultiPhaseCoordinates(i + 1).X, Height - AbsoluteMultiPhaseCoordinates(i + 1).Y), False, True)
                            Next

                            CloseGraphicalEditorUserFunctionCall("InsertMultiphaseConnection")

                            ' For a non-orthogonal end, the first two points are removed, which
                            ' leaves the last two as the start of the next segment. The next two
                            ' clicks bring the count back to 4 and trigger another insertion.
                            Select Case RootGraphicalEditorItem.IsMultiphaseEndLineIsOrthogonal
                                Case True
                                    ConnectionInsertionPoints.Clear()
                                Case Else
                                    ConnectionInsertionPoints.Remove(ConnectionInsertionPoints(0))
                                    ConnectionInsertionPoints.Remove(ConnectionInsertionPoints(0))

                            End Select
                    End Select
            End Select
        Catch ex As Exception
            CloseGraphicalEditorUserFunctionCall("InsertMultiphaseConnection")
        End Try
    End Sub


    ''' <summary>
    ''' Maps a display position to model space, applies the current offset, and hit-tests the root
    ''' item. It returns the hit object only when it is a VeltaNoConnection; a miss, another object
    ''' type or any exception gives Nothing.
    ''' </summary>
    Private Function GetConnectionAtPosition(CurrentPosition As Point) As VeltaNoConnection
        Dim ResultConnection As VeltaNoConnection = Nothing
        Try

            ResultConnection = TryCast(RootGraphicalEditorItem.HitTest(GetOffSetPosition(RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(CurrentPosition, True)))?.SourceVeltaNoObject, VeltaNoConnection)
        Catch ex As Exception
            ResultConnection = Nothing
        End Try
        Return ResultConnection
    End Function

    ''' <summary>
    ''' Creates the pending thumbnail as a connection and places its two ends. A point left at (0,0)
    ''' counts as omitted and is replaced by the matching stored insertion point, so single-phase
    ''' calls can pass no arguments.
    ''' </summary>
    Private Function InsertConnectionThumbnail(Optional Point1 As Point = Nothing, Optional Point2 As Point = Nothing, Optional RaiseRefresh As Boolean = True, Optional FromMultiPhase As Boolean = False) As VeltaNoConnection
        If Point1.IsEmpty Then Point1 = ConnectionInsertionPoints(0)
        If Point2.IsEmpty Then Point2 = ConnectionInsertionPoints(1)
        ' Insertion needs a thumbnail viewer item as the first selected UI item. Without one, the
        ' collected points are discarded so the next click starts a new connection.
        Dim ThumbnailToInsert = TryCast(GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems(0), VeltaNoThumbnailViewerItem)
        If ThumbnailToInsert Is Nothing Then
            ConnectionInsertionPoints.Clear()
            Return Nothing
        End If
        Dim ConnectionTheBeingInserted As VeltaNoConnection
        ConnectionTheBeingInserted = InsertPendingthumbnail(, True, FromMultiPhase)
        If ConnectionTheBeingInserted Is Nothing OrElse ConnectionTheBeingInserted.IsValid = False Then Return Nothing
        Dim NewGraphicalEditorItem As New VeltaNoGraphicalEditorItem(ConnectionTheBeingInserted, Me)
        ' The flag is raised before the ends are positioned, so SetPosition and SetPoint1Position
        ' can tell that a thumbnail insertion is under way.
        VeltaNoConnection.ConnectionThumbnailInsertionInProgress = True
        ConnectionTheBeingInserted.SetPosition(Point1)
        ConnectionTheBeingInserted.SetPoint1Position(MainVeltaNoGraphicalElement, Point2)
        ' Harness connections keep cached data on the elements they connect, so those caches are
        ' reset once both ends are placed.
        If ConnectionTheBeingInserted.IsHarness Then ConnectionTheBeingInserted.ResetCashOnConnectedElements()
        Return ConnectionTheBeingInserted
    End Function

    ''' <summary>
    ''' An association block is spanned by two clicks. Between the clicks the cross cursor is
    ''' switched off.
    ''' </summary>
    Private Sub AddAssociationBlockInsertionPoint(AdjustedMousePosition As Point)
        Try
            AssociationBlockInsertionPoints.Add(AdjustedMousePosition)
            If AssociationBlockInsertionPoints.Count = 2 Then
                InsertAssociationBlockThumbnail()
                AssociationBlockInsertionPoints.Clear()
                SelectionRectangleFirstCornerPosition = Nothing

                ' During the close call, the session exposes the block just inserted, taken as the
                ' last child of the main object. It is cleared right after, so it only applies to
                ' this one close.
                VeltaNoGlobalStuff.Session.AssociationBlockBeingInserted = TryCast(MainVeltaNoGraphicalObject.Children.List(MainVeltaNoGraphicalObject.Children.Count - 1), VeltaNoAssociationBlock)
                CloseGraphicalEditorUserFunctionCall("Insert connection")
                VeltaNoGlobalStuff.Session.AssociationBlockBeingInserted = Nothing

            Else
                DrawCross = False
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same two-point scheme as connection insertion: a (0,0) argument falls back to the stored
    ''' clicks. MoveAfterThumbnailInsert is set on the main object while the block is created and
    ''' positioned.
    ''' </summary>
    Private Sub InsertAssociationBlockThumbnail(Optional Point1 As Point = Nothing, Optional Point2 As Point = Nothing)
        MainVeltaNoGraphicalObject.MoveAfterThumbnailInsert = True
        If Point1.IsEmpty Then Point1 = AssociationBlockInsertionPoints(0)
        If Point2.IsEmpty Then Point2 = AssociationBlockInsertionPoints(1)

        Dim ThumbnailToInsert = TryCast(GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems(0), VeltaNoThumbnailViewerItem)
        If ThumbnailToInsert Is Nothing Then
            AssociationBlockInsertionPoints.Clear()
            Exit Sub
        End If
        Dim AssociationBlockTheBeingInserted As VeltaNoAssociationBlock
        AssociationBlockTheBeingInserted = InsertPendingthumbnail(, True)
        If AssociationBlockTheBeingInserted Is Nothing Then Exit Sub
        Dim NewGraphicalEditorItem As New VeltaNoGraphicalEditorItem(AssociationBlockTheBeingInserted, Me)
        If AssociationBlockTheBeingInserted.IsValid = False Then Exit Sub
        AssociationBlockTheBeingInserted.SetPosition(Point1)
        AssociationBlockTheBeingInserted.SetPoint1Position(MainVeltaNoGraphicalElement, Point2)
        MainVeltaNoGraphicalObject.MoveAfterThumbnailInsert = False
    End Sub
#End Region

#Region "Idle Behaviour and Status"

    ''' <summary>
    ''' Returns the display to idle. It clears every pending insertion, link, pan and paste state,
    ''' resets the toggled ribbon items to Normal and empties the click lists. A list block still
    ''' being inserted is deleted rather than left on the drawing.
    ''' </summary>
    Public Sub ResetAllIdleFunctions() Implements IVeltaNoGraphicalDisplay.ResetAllIdleFunctions
        ResetObjectInCreation()
        ResetThumbnailInsertPending()
        ResetLinkWith()
        ConnectionInsertionPoints.Clear()
        SelectionRectangleFirstCornerPosition = Nothing
        PanOccured = False
        _InsertingThumbnail = False
        GetView.ViewInAction = Nothing
        If ChamferRectangleCornersEnabled Then ChamferCornersItem.Status = VeltaNoRibbonItem.Statuses.Normal
        If ScalingEnabled Then ScalingItem.Status = VeltaNoRibbonItem.Statuses.Normal
        If GetView.ParentVeltaNoForm.ActiveDrawingObjectRibbonItem IsNot Nothing Then GetView.ParentVeltaNoForm.ActiveDrawingObjectRibbonItem.Status = VeltaNoRibbonItem.Statuses.Normal
        If ListBlockBeingInserted IsNot Nothing Then ListBlockBeingInserted.DeleteObject(False, True)
        ListBlockBeingInserted = Nothing
        TempDeltaMultiPhaseSpacing = 0
        UserClicks.Clear()
        CancelClickAndDrag()
        PasteInitialised = False
        ThumbnailGotInserted = False
    End Sub

    ''' <summary>
    ''' Ends a user function call on the owning form and clears the per-action state of the display.
    ''' Errors in the inner part are swallowed. The Finally block always cancels click-and-drag and
    ''' clears paste, the orientable-point window and the list block column delta, so the display is
    ''' not left mid-drag even when closing fails.
    ''' </summary>
    Public Sub CloseGraphicalEditorUserFunctionCall(FunctionCall As String) Implements IVeltaNoGraphicalDisplay.CloseGraphicalEditorUserFunctionCall
        Try
            Try
                If GetView IsNot Nothing Then
                    GetView.ViewInAction = Nothing
                    If GetView.ParentVeltaNoForm IsNot Nothing Then
                        GetView.ParentVeltaNoForm.CloseUserFunctionCall(FunctionCall, True)
                        ' Symbol-on-axis insertion only returns the form to idle when the
                        ' thumbnail is not locked. While locked, the pending flag stays set so
                        ' more axis insertions can follow.
                        If SymbolsOnAxisPending AndAlso ThumbnailLocked = False Then
                            GetView.ParentVeltaNoForm.SetToIdle()
                            SymbolsOnAxisPending = False
                        End If
                    End If

                    If GetView.ParentVeltaNoEditorForm IsNot Nothing Then
                        GetView.ParentVeltaNoEditorForm.SetRibbon()
                        If ListBlockBeingSplit Then
                            GetView.ParentVeltaNoEditorForm.SetToIdle()
                            GetView.ParentVeltaNoEditorForm.ListBlockToSplit = Nothing
                        End If
                    End If
                End If

                If UserClicks IsNot Nothing Then UserClicks.Clear()
                ' A stretchable layout item still pending at close time was never finished, so its
                ' source object is deleted instead of being kept.
                If StretchableLayoutItemBeingInserted IsNot Nothing AndAlso StretchableLayoutItemBeingInserted.SourceVeltaNoObject IsNot Nothing Then StretchableLayoutItemBeingInserted.SourceVeltaNoObject.DeleteObject()
                StretchableLayoutItemBeingInserted = Nothing
                VeltaNoGraphicalObject.CopyInProcess = False
                MouseOffSetWithMovedObjectPosition = Nothing
                SelectedTextFromMaxWidthCorner = Nothing
                AssociationBlockInsertionPoints.Clear()
                _RemainingExpectedUserClicks = 0
            Catch ex As Exception
            End Try
        Finally
            CancelClickAndDrag()
            PasteInitialised = False
            OrientableConnectionPointsWindow = Nothing
            VeltaNoGlobalStuff.ListBlockColumnMouseDelta = Nothing
        End Try
    End Sub
#Region "Symbols on Axis"
    ''' <summary>
    ''' When the ribbon item is pressed (DownState), this view becomes active and two clicks are
    ''' expected: the start and end of the axis line. Any other status releases the view and expects
    ''' no clicks.
    ''' </summary>
    Public Sub InitialiseConnectionNumberOnAxis(RibbonItem As VeltaNoRibbonItem) Implements IVeltaNoGraphicalDisplay.InitialiseConnectionNumberOnAxis
        DrawElastic = False
        Select Case RibbonItem.Status
            Case VeltaNoRibbonItem.Statuses.DownState
                GetView.SetAsActiveView()
                ResetExpectedUserClicks(2)
            Case Else
                GetView.ViewInAction = Nothing
                ResetExpectedUserClicks(0)
        End Select
    End Sub
    ''' <summary>
    ''' Works like InitialiseConnectionNumberOnAxis. The two expected clicks define the alignment
    ''' line used by SetAlignObjects.
    ''' </summary>
    Public Sub InitialiseAlignObjects(RibbonItem As VeltaNoRibbonItem) Implements IVeltaNoGraphicalDisplay.InitialiseAlignObjects
        DrawElastic = False
        Select Case RibbonItem.Status
            Case VeltaNoRibbonItem.Statuses.DownState
                GetView.SetAsActiveView()
                ResetExpectedUserClicks(2)
            Case Else
                GetView.ViewInAction = Nothing
                ResetExpectedUserClicks(0)
        End Select
    End Sub

    ''' <summary>
    ''' Two-click placement of a cable indicator. The first click starts the elastic line. The
    ''' second inserts the indicator at the first click and stretches it to the second.
    ''' </summary>
    Private Sub SetCableIndicatorInsertionPoints(RelativePosition As Point)
        Try
            ' If the session refuses to open the call, all click and elastic state is dropped so
            ' no half-started placement remains.
            If VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("InsertCableIndicator") = False Then
                ParentVeltaNoContainer.ParentVeltaNoForm.ElasticStartPoint = Nothing
                UserClicks.Clear()
                CloseGraphicalEditorUserFunctionCall("InsertCableIndicator")
                Exit Sub
            End If
            If UserClicks.Count = 0 Then
                ParentVeltaNoContainer.ParentVeltaNoForm.ElasticStartPoint = New VeltaNoElasticStartPoint(GetView, RelativePosition)
                AddUserClick(RelativePosition)
                DrawElastic = True
                Exit Sub
            Else
                DrawElastic = False
                Dim MainGraphicalEditorItem As New VeltaNoGraphicalEditorItem(MainVeltaNoGraphicalElement, Me)
                Dim StartPoint = UserClicks(0)
                Dim EndPoint = RelativePosition


                Dim CableIndicator = TryCast(InsertPendingthumbnail(UserClicks(0), False,,, True), VeltaNoCableIndicator)
                ' Point1 is stored relative to the indicator position. For example, a start of
                ' (100,50) and an end of (160,80) give a stored Point1 of (60,30).
                If CableIndicator IsNot Nothing Then CableIndicator.Point1.StoredPosition = New Point(RelativePosition.X - UserClicks(0).X, RelativePosition.Y - UserClicks(0).Y)
                CableIndicator?.JustGotInsertedAndResized
                CableIndicator.ResetGraphicalCashes(,)
                ' After the geometry changes, the graphical and value caches are rebuilt and the
                ' represented cable's cabling is updated, so the drawing shows the new indicator.
                CableIndicator.RepresentedCable?.UpdateCablingV2()
                CableIndicator.ResetCashedValues(True)
                Dim ParentVeltaNoEditorForm As VeltaNoEditorForm = GetView.ParentVeltaNoEditorForm
                ' The new indicator is only selected when the library editor's thumbnail is not
                ' locked.
                If ParentVeltaNoEditorForm IsNot Nothing AndAlso ParentVeltaNoEditorForm.MainEditorContainer.LibraryEditor.ThumbnailLocked = False Then
                    Dim NewGraphicalEditorItem As New VeltaNoGraphicalEditorItem(CableIndicator, Me)

                    NewGraphicalEditorItem.Selected = True
                End If

                ResetExpectedUserClicks()

                VeltaNoGlobalStuff.Session.CloseUserFunctionCall("InsertCableIndicator")
            End If
        Catch ex As Exception
            ParentVeltaNoContainer.ParentVeltaNoForm.ElasticStartPoint = Nothing
            UserClicks.Clear()
        End Try
        ResetExpectedUserClicks()

        VeltaNoGlobalStuff.Session.CloseUserFunctionCall("InsertCableIndicator")

    End Sub

    ''' <summary>
    ''' The two clicks define an axis line. Each connection of the main object is treated as a
    ''' segment from its position to its Point1 position. Where that segment crosses the axis, the
    ''' connection text is moved to the crossing point, so all numbers line up along the drawn line.
    ''' </summary>
    Private Sub SetConnectionNumberOnAxis(RelativePosition As Point)
        VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("SetConnectionNumberOnAxis")
        If UserClicks.Count = 0 Then
            ParentVeltaNoContainer.ParentVeltaNoForm.ElasticStartPoint = New VeltaNoElasticStartPoint(GetView, RelativePosition)
            AddUserClick(RelativePosition)
            DrawElastic = True
        Else
            DrawElastic = False
            Dim MainGraphicalEditorItem As New VeltaNoGraphicalEditorItem(MainVeltaNoGraphicalElement, Me)
            Dim StartPoint = UserClicks(0)
            Dim EndPoint = RelativePosition

            Dim IntersectionPoint = New Point
            For Each ItemConnection In MainVeltaNoGraphicalObject.ConnectionList
                If VeltaNoGraphicalElement.FindLinesIntersection(StartPoint, EndPoint, ItemConnection.DisplayedPosition(MainVeltaNoGraphicalElement, False, True), ItemConnection.Point1.DisplayedPosition(MainVeltaNoGraphicalElement, False, True), IntersectionPoint) Then
                    ItemConnection.MoveConnectionTextToPoint(MainVeltaNoGraphicalElement, IntersectionPoint)
                End If
            Next

            ResetExpectedUserClicks()

            VeltaNoGlobalStuff.Session.CloseUserFunctionCall("MoveConnectionNumbers on Axis")
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Aligns the selected items to the first click of a two-click line. A vertical line (equal X)
    ''' aligns X positions, a horizontal line (equal Y) aligns Y positions, and a slanted line moves
    ''' nothing. It needs an editor form.
    ''' </summary>
    Private Sub SetAlignObjects(RelativePosition As Point)
        Try
            If GetView.ParentVeltaNoEditorForm Is Nothing Then Exit Sub
            VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("SetAlignObjects")
            If UserClicks.Count = 0 Then
                ParentVeltaNoContainer.ParentVeltaNoForm.ElasticStartPoint = New VeltaNoElasticStartPoint(GetView, RelativePosition)
                AddUserClick(RelativePosition)
                DrawElastic = True
            Else
                DrawElastic = False
                Dim MainGraphicalEditorItem = New VeltaNoGraphicalEditorItem(MainVeltaNoGraphicalElement, Me)
                Dim StartPoint As Point = UserClicks(0)
                Dim EndPoint As Point = RelativePosition

                Select Case True
                    Case StartPoint.X = EndPoint.X
                        For Each ItemToAlign In GetView.ParentVeltaNoEditorForm.SelectedVeltaNoUIItems.InnerList
                            Dim CurrentGraphicalEditorItem = TryCast(ItemToAlign, VeltaNoGraphicalEditorItem)
                            If CurrentGraphicalEditorItem IsNot Nothing Then
                                ' Each item moves by the difference between its displayed X and
                                ' the line X. For example, an item at X 130 with a start X of 100
                                ' gives a delta of 30, so it moves by (-30,0) and lands on X 100.
                                Dim MovingDelta = CurrentGraphicalEditorItem.SourceVeltaNoGraphicalElement.DisplayedPosition(RootGraphicalEditorItem.SourceVeltaNoGraphicalElement).X - StartPoint.X
                                CurrentGraphicalEditorItem.SourceVeltaNoGraphicalObject.Move(CurrentGraphicalEditorItem.GraphicalContext, New Point(0 - MovingDelta, 0), 1, GetView(False))
                            End If
                        Next
                    Case StartPoint.Y = EndPoint.Y
                        For Each ItemToAlign In GetView.ParentVeltaNoEditorForm.SelectedVeltaNoUIItems.InnerList
                            Dim CurrentGraphicalEditorItem = TryCast(ItemToAlign, VeltaNoGraphicalEditorItem)
                            If CurrentGraphicalEditorItem IsNot Nothing Then
                                ' Same rule on the Y axis: the item moves by -(itemY - startY) so
                                ' its displayed Y matches the horizontal line.
                                Dim MovingDelta = CurrentGraphicalEditorItem.SourceVeltaNoGraphicalElement.DisplayedPosition(RootGraphicalEditorItem.SourceVeltaNoGraphicalElement).Y - StartPoint.Y
                                CurrentGraphicalEditorItem.SourceVeltaNoGraphicalObject.Move(CurrentGraphicalEditorItem.GraphicalContext, New Point(0, 0 - MovingDelta), 1, GetView(False))
                            End If
                        Next
                    Case Else
                    End Select

                ResetExpectedUserClicks()

                VeltaNoGlobalStuff.Session.CloseUserFunctionCall("AlignObjects")
                GetView.ParentVeltaNoForm.SetToIdle(False)
                Invalidate()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Inserts the pending thumbnail at every point where the two-click line crosses a connection
    ''' segment. Connections are visited in their sorted graphical order, so the symbols are
    ''' inserted in that order.
    ''' </summary>
    Private Sub SetInsertSymbolsOnAxis(RelativePosition As Point)
        VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("SetInsertSymbolsOnAxis", True)
        Try
            If UserClicks.Count = 0 Then
                ParentVeltaNoContainer.ParentVeltaNoForm.ElasticStartPoint = New VeltaNoElasticStartPoint(GetView, RelativePosition)
                AddUserClick(RelativePosition)
                DrawElastic = True
            Else
                DrawElastic = False
                Dim MainGraphicalEditorItem As New VeltaNoGraphicalEditorItem(MainVeltaNoGraphicalElement, Me)
                Dim StartPoint = UserClicks(0)
                Dim EndPoint = RelativePosition

                Dim IntersectionPoint As New Point
                Dim SortedConnectionList = VeltaNoConnection.SortConnectionsBasedOnGraphicalPosition(MainVeltaNoGraphicalObject.ConnectionList)
                Dim LastInsertedThumbnail As VeltaNoGraphicalObject = Nothing
                For Each ItemConnection As VeltaNoConnection In SortedConnectionList.List
                    If VeltaNoGraphicalElement.FindLinesIntersection(StartPoint, EndPoint, ItemConnection.DisplayedPosition(MainVeltaNoGraphicalElement, False, True), ItemConnection.Point1.DisplayedPosition(MainVeltaNoGraphicalElement, False, True), IntersectionPoint) Then
                        Dim ConnectionPointAtIntersection = False
                        ' One symbol can have connection points on several adjacent connections.
                        ' If the symbol inserted last already has a connection point at this
                        ' crossing, no second symbol is placed there. Only the last inserted
                        ' symbol is checked.
                        If LastInsertedThumbnail IsNot Nothing Then
                            For Each ExistingConnectionPoint In LastInsertedThumbnail.ListAllConnectionPoints()
                                If ExistingConnectionPoint.DisplayedPosition(MainGraphicalEditorItem.SourceVeltaNoGraphicalObject, , True).Equals(IntersectionPoint) Then

                                    ConnectionPointAtIntersection = True
                                    Exit For
                                End If
                            Next
                        End If
                        If ConnectionPointAtIntersection = False Then LastInsertedThumbnail = InsertPendingthumbnail(IntersectionPoint, , , True)
                    End If
                Next

                ResetExpectedUserClicks()
                CloseGraphicalEditorUserFunctionCall("SetInsertSymbolsOnAxis")
            End If

        Catch ex As Exception
            ' Any failure during axis insertion returns the owning form to idle.
            If GetView IsNot Nothing AndAlso GetView.ParentVeltaNoForm IsNot Nothing Then GetView.ParentVeltaNoForm.SetToIdle()
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The zoom ratio is the display width divided by the width of the extended displayed area. For
    ''' example, 800 pixels over an area 1600 wide gives 0.5. Without a main element it stays 1.
    ''' </summary>
    Private Sub SetZoomRatio()
        _ZoomRatio = 1
        If MainVeltaNoGraphicalElement IsNot Nothing Then _ZoomRatio = Width / MainVeltaNoGraphicalElement.ExtendedDisplayedArea.Width
    End Sub

    ''' <summary>
    ''' Applies the display offset: X is shifted by -OffSet.X and Y by +OffSet.Y, so (100,50) with
    ''' an offset of (10,20) becomes (90,70). While a layout instance is being dragged, the position
    ''' is first replaced by that instance's absolute position plus the mouse delta scaled by
    ''' ZoomRatio, with Y inverted.
    ''' </summary>
    Public Function GetOffSetPosition(CurrentPosition As Drawing.Point) As Drawing.Point
        If SelectedLayoutInstanceAbsolutePosition.IsEmpty = False AndAlso MouseDelta.IsEmpty = False Then
            CurrentPosition = SelectedLayoutInstanceAbsolutePosition
            CurrentPosition.Offset(New Point(CInt(MouseDelta.X * ZoomRatio), 0 - CInt(MouseDelta.Y * ZoomRatio)))
        End If
        Return New Point(CurrentPosition.X - OffSet.X, CurrentPosition.Y + OffSet.Y)
    End Function
    ''' <summary>
    ''' Zooms so that the rectangle spanned by two points fills the display. A rectangle with zero
    ''' width or height is ignored, which also avoids dividing by zero.
    ''' </summary>
    Public Sub ZoomWindow(FirstPoint As Point, SecondPoint As Point)
        Dim DisplayRectangle = GetRectangleFromTwoPoints(FirstPoint, SecondPoint, False)
        If DisplayRectangle.Width = 0 Or DisplayRectangle.Height = 0 Then Exit Sub

        Dim scaleX As Double = Width / DisplayRectangle.Width
        Dim scaley As Double = Height / DisplayRectangle.Height

        Dim NewOffSet As Point
        ' The smaller scale is used so the whole rectangle fits. For example, a 400x200 rectangle
        ' on an 800x600 display gives scaleX 2 and scaleY 3, so the ratio is 2 and the rectangle
        ' fills the full width.
        If scaleX > scaley Then
            ZoomRatio = scaley
            NewOffSet = New Point(DisplayRectangle.X * ZoomRatio, DisplayRectangle.Y * ZoomRatio)
        Else
            ZoomRatio = scaleX
            NewOffSet = New Point(DisplayRectangle.X * ZoomRatio, DisplayRectangle.Y * ZoomRatio)
        End If

        Dim OriginalOffset = MainVeltaNoGraphicalElement.GetCurrentOffset
        Dim GraphicalDisplayOffSetX As Integer = OriginalOffset.X * ZoomRatio
        Dim GraphicalDisplayOffSetY As Integer = OriginalOffset.Y * ZoomRatio

        ' Centres the scaled rectangle in the spare space and removes the element's own offset
        ' scaled to the new ratio. In the 400x200 example, the spare width is 0 and the spare
        ' height is (600-400)/2 = 100.
        Dim ModelGraphicalDisplayOffSetX As Integer = CInt((Width - (DisplayRectangle.Width * ZoomRatio)) / 2) - GraphicalDisplayOffSetX
        Dim ModelGraphicalDisplayOffSetY As Integer = CInt((Height - (DisplayRectangle.Height * ZoomRatio)) / 2) - GraphicalDisplayOffSetY

        OffSet = New Point(-NewOffSet.X + ModelGraphicalDisplayOffSetX, -NewOffSet.Y + ModelGraphicalDisplayOffSetY)
        Invalidate()
    End Sub
    ''' <summary>
    ''' When the sub-grid is shown, it also draws the main grid. The sub-grid branch comes first, so
    ''' ShowGrid alone only draws the main grid.
    ''' </summary>
    Private Sub DrawGridIfRequired(GraphicalDisplayGraphics As Graphics)
        Select Case True
            Case GetView.ParentVeltaNoForm.ShowSubGrid
                DrawSubGrid(GraphicalDisplayGraphics)
                DrawGrid(True, GraphicalDisplayGraphics)
            Case GetView.ParentVeltaNoForm.ShowGrid
                DrawGrid(False, GraphicalDisplayGraphics)
        End Select
    End Sub

    ''' <summary>
    ''' Draws the main grid as dots. The display corners are mapped to model coordinates and snapped
    ''' to grid multiples. Dots are then added from one step beyond each edge to one step beyond the
    ''' opposite edge, so the grid reaches past the visible edges.
    ''' </summary>
    Private Sub DrawGrid(SubGridOn As Boolean, GraphicalDisplayGraphics As Graphics)
        Dim GridStep = SourceVeltaNoGraphicalElement.Environment(True).GridStep
        Dim SubGridDevider As Integer = SourceVeltaNoGraphicalElement.Environment(True).SubGridDevider
        ' Main dots are drawn as larger 3x3 squares only when the sub-grid is on and sub-grid
        ' points would be more than 8 pixels apart. Otherwise each dot is a single pixel.
        Dim DrawSubGridPoint = SubGridOn And ((GridStep / SubGridDevider) * ZoomRatio) > 8
        Dim aGridStep = GridStep * RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.Scale * ZoomRatio
        ' At 6 pixels or less between grid lines the dots would merge, so nothing is drawn.
        If aGridStep <= 6 Then Exit Sub

        Dim RootScaledMousePosition = RootGraphicalEditorItem.GetScaledMousePosition(New Point(0, Height))
        Dim RootScaledMousePosition2 = RootGraphicalEditorItem.GetScaledMousePosition(New Point(Width, 0))

        ' Rounds the left edge to a grid multiple and steps one grid step further out. For
        ' example, GridStep 10 and a model X of 23 give CInt(2.3) = 2, so the start is (2-1)*10 =
        ' 10.
        Dim Solution = (CInt(RootScaledMousePosition.X / GridStep) - 1) * GridStep
        Dim Solution1 = (CInt(RootScaledMousePosition2.X / GridStep) + 1) * GridStep

        Dim Solution2 = (CInt(RootScaledMousePosition.Y / GridStep) - 1) * GridStep
        Dim Solution3 = (CInt(RootScaledMousePosition2.Y / GridStep) + 1) * GridStep
        Dim ActiveViewedGraphicsPosition1 = RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(New Point(Solution, Solution2))
        Dim ActiveViewedGraphicsPosition2 = RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(New Point(Solution1, Solution3))

        Dim xStart = ActiveViewedGraphicsPosition1.X
        Dim xEnd = ActiveViewedGraphicsPosition2.X
        Dim yStart = ActiveViewedGraphicsPosition1.Y
        Dim yEnd = ActiveViewedGraphicsPosition2.Y

        Dim SubDotPath As New GraphicsPath
        If DrawSubGridPoint Then
            SubDotPath.AddRectangle(New Rectangle(-1, -1, 3, 3))
        Else
            SubDotPath.AddRectangle(New Rectangle(0, 0, 1, 1))
        End If
        Dim DotsSubPath As New GraphicsPath
        Dim myMatrix As New Matrix
        Dim currentPointMatrix As New Matrix
        Dim CurrentDelta As Double = 0

        ' Builds one row of dots. The loop variable is reassigned to the next grid column minus 1,
        ' because Next adds 1. For example, xStart 5 with a 20-pixel step sets x to 24, and Next
        ' makes it 25.
        For x As Double = xStart To xEnd
            Dim ClonedPath As GraphicsPath = SubDotPath.Clone

            currentPointMatrix.Translate(x, 0)
            ClonedPath.Transform(currentPointMatrix)
            DotsSubPath.AddPath(ClonedPath, False)
            ClonedPath.Dispose()
            ' The matrix is reset after each use so the translations do not add up from one dot to
            ' the next.
            currentPointMatrix.Reset()

            CurrentDelta += GridStep
            x = xStart + CurrentDelta * RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.Scale * ZoomRatio - 1

        Next

        Dim DotMatrixGraphicPath As New GraphicsPath
        CurrentDelta = 0
        ' Copies the finished row once per grid line down the display. The same minus-1 rule
        ' applies because Next adds 1 to y.
        For y As Double = yStart To yEnd
            Dim ClonedPath As GraphicsPath = DotsSubPath.Clone

            currentPointMatrix.Translate(0, y)
            ClonedPath.Transform(currentPointMatrix)
            DotMatrixGraphicPath.AddPath(ClonedPath, False)
            ClonedPath.Dispose()
            currentPointMatrix.Reset()

            CurrentDelta += GridStep
            y = yStart + CurrentDelta * RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.Scale * ZoomRatio - 1

        Next

        ' The same dot path is filled first with the background brush and then with the grid
        ' brush.
        GraphicalDisplayGraphics.FillPath(BackColorBrush, DotMatrixGraphicPath)
        GraphicalDisplayGraphics.FillPath(GridBrush, DotMatrixGraphicPath)
        currentPointMatrix.Dispose()
        myMatrix.Dispose()
        DotsSubPath.Dispose()
        SubDotPath.Dispose()
        DotMatrixGraphicPath.Dispose()
    End Sub

#End Region
End Class
