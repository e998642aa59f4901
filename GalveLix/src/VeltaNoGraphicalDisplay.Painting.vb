' Draws onto a PictureBox-derived editing surface: a dotted sub-grid, highlighted objects, the
' insertion point nearest the cursor, and previews of items waiting to be placed. It also applies
' mouse-wheel edits to the current selection: rotation, scaling, chamfer radius and text width.
' Each drawing routine takes the Graphics of a paint pass and maps between drawing units and
' display pixels through RootGraphicalEditorItem, ZoomRatio and OffSet. One function checks the
' editor's modes in a fixed order to decide whether hover detection runs. Wheel handlers change
' objects and then call the shadowed Invalidate, which also refreshes the form's status bar.
Imports ElviNo
Imports RalraRia
Imports ElviNo.VeltaNoInterfaces
Imports System.Windows.Forms
Imports System.Drawing
Imports ElviNo.VeltaNoGlobalStuff
Imports ElviNo.VeltaNoDrawingObject
Imports System.Drawing.Drawing2D
Imports ElviNo.VeltaNoWorkObject
Imports System.Runtime.InteropServices

Partial Public Class VeltaNoGraphicalDisplay
    Inherits PictureBox
    Implements IVeltaNoScrollableControl, IVeltaNoGraphicalDisplay

#Region "Painting"
    ''' <summary>
    ''' Paints the sub-grid as single-pixel dots, one at each sub-grid crossing inside the visible
    ''' area. One row of dots is built first, then copied once per sub-grid row, so the whole
    ''' pattern is filled with one FillPath call per brush.
    ''' </summary>
    Private Sub DrawSubGrid(ByVal GraphicalDisplayGraphics As Graphics)
        Dim GridStep As Integer = SourceVeltaNoGraphicalElement.Environment(True).GridStep
        Dim SubGridStep As Double = GridStep / SourceVeltaNoGraphicalElement.Environment(True).SubGridDevider
        ' Dots closer than about 8 pixels apart are skipped. For example, GridStep 10 with
        ' SubGridDevider 2 gives a 5-unit step; at ZoomRatio 1.5 that is 7.5 pixels, so nothing is
        ' drawn, while at ZoomRatio 2 it is 10 pixels and the grid is drawn.
        If SubGridStep * ZoomRatio <= 8 Then Return

        ' The display's bottom-left pixel (0, Height) gives the minimum corner and the top-right
        ' pixel (Width, 0) gives the maximum corner in drawing units.
        Dim UpperLeft As Point = RootGraphicalEditorItem.GetScaledMousePosition(New Point(0, Height), False)
        Dim LowerRight As Point = RootGraphicalEditorItem.GetScaledMousePosition(New Point(Width, 0), False)
        ' Bounds are snapped to whole grid steps and pushed one step beyond each edge. CInt rounds
        ' to the nearest value, so the extra step keeps the edges covered: X 37 with step 10 gives
        ' CInt(3.7)=4, so the minimum is 30; X 123 gives 12, so the maximum is 130.
        Dim GridMinX As Integer = (CInt(UpperLeft.X / GridStep) - 1) * GridStep
        Dim GridMaxX As Integer = (CInt(LowerRight.X / GridStep) + 1) * GridStep
        Dim GridMinY As Integer = (CInt(UpperLeft.Y / GridStep) - 1) * GridStep
        Dim GridMaxY As Integer = (CInt(LowerRight.Y / GridStep) + 1) * GridStep
        ' The snapped corners are converted back to display pixels, so the loops below work in
        ' pixels.
        UpperLeft = RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(New Point(GridMinX, GridMinY), False)
        LowerRight = RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(New Point(GridMaxX, GridMaxY), False)
        Dim XMin As Integer = UpperLeft.X
        Dim XMax As Integer = LowerRight.X
        Dim YMin As Integer = UpperLeft.Y
        Dim YMax As Integer = LowerRight.Y

        Dim ReferenceGridCell As New GraphicsPath
        ' Every dot is a clone of this 1x1 rectangle, translated into place.
        ReferenceGridCell.AddRectangle(New Rectangle(0, 0, 1, 1)) 'add pixel to reference bitmap

        Dim VerticalLineOfCells As New GraphicsPath
        Dim VerticalLineOfCellsMatrix As New Matrix
        Dim ReferenceGridCellMatrix As New Matrix
        Dim CurrentPosition As Double = 0
        Dim LineOfCells As GraphicsPath

        ' X is reassigned inside the loop to XMin + n·step·zoom − 1, and Next then adds 1, so the
        ' dots fall exactly at XMin, XMin+10, XMin+20 and so on for a 10-pixel spacing. Computing
        ' from XMin each time keeps fractional spacing from drifting.
        For X As Double = XMin To XMax Step 1
            Dim NewGridCell As GraphicsPath = CType(ReferenceGridCell.Clone(), GraphicsPath)
            ReferenceGridCellMatrix.Translate(CSng(X), 0)
            NewGridCell.Transform(ReferenceGridCellMatrix)
            VerticalLineOfCells.AddPath(NewGridCell, False)
            NewGridCell.Dispose()
            ' Resetting the matrix stops translations from adding up from one dot to the next.
            ReferenceGridCellMatrix.Reset()
            CurrentPosition += SubGridStep
            X = XMin + (CurrentPosition * ZoomRatio) - 1
        Next
        LineOfCells = New GraphicsPath
        CurrentPosition = 0
        ' Same stepping as the X loop. Each pass offsets a full copy of the dot row by Y.
        For Y As Double = YMin To YMax Step 1
            Dim NewLineOfCells As GraphicsPath = CType(VerticalLineOfCells.Clone(), GraphicsPath)
            ReferenceGridCellMatrix.Translate(0, CSng(Y))
            NewLineOfCells.Transform(ReferenceGridCellMatrix)
            LineOfCells.AddPath(NewLineOfCells, False)
            NewLineOfCells.Dispose()
            ReferenceGridCellMatrix.Reset()
            CurrentPosition += SubGridStep
            Y = YMin + (CurrentPosition * ZoomRatio) - 1
        Next
        ' The background brush is filled first, so the grid brush is drawn over the background
        ' colour and not over anything painted earlier at those pixels.
        GraphicalDisplayGraphics.FillPath(BackColorBrush, LineOfCells)
        GraphicalDisplayGraphics.FillPath(GridBrush, LineOfCells)
        ReferenceGridCellMatrix.Dispose()
        VerticalLineOfCellsMatrix.Dispose()
        VerticalLineOfCells.Dispose()

        ReferenceGridCell.Dispose()
        LineOfCells.Dispose()

    End Sub


    Public Sub AdjustCurrentMousePositionAfterDisplayChange()
        ' Recomputes the adjusted mouse position from the last raw position. This keeps hover
        ' logic consistent after zoom or scroll changes the mapping.
        CurrentMousePosition = GetAdjustedMouseLocation(PreviousUnadjustedMousePosition)
    End Sub


    Public Sub AdjustCurrentMousePositionAfterDisplayMove(ByVal DeltaX As Integer, ByVal DeltaY As Integer)
        ' Uses the general display-change path, which recomputes from the stored raw position.
        AdjustCurrentMousePositionAfterDisplayChange()
    End Sub
    'This method determines if hitem detection is relevant
    Private Function ShouldMouseOverItemBeEvaluated(ByRef SurfaceTest As Boolean) As Boolean
        ' Select Case True takes the first matching branch, so the order below is the priority.
        ' Moving a branch changes which mode wins. SurfaceTest is written only by the
        ' idle-function branches and the pending-layout branch; otherwise it keeps the caller's
        ' value.
        If GetView.ParentVeltaNoEditorForm Is Nothing Then Return False
        Select Case True

            Case IsEnforedLayoutInstancedMoved()


                Return False

            Case ListBlockBeingSplit

                Return False

            Case SelectionRectangleSecondCornerPosition IsNot Nothing

                Return False

            Case Not IsViewGraphicallyEditable()

                Return False

            Case CType(VeltaNoConstructionPoint.MouseCapturedConstructionPoint, Object) IsNot Nothing

                Return False

            ' A selected layout instance turns evaluation on even when a later condition, such as
            ' an active paste, would turn it off.
            Case LayoutInstanceSelected()


                Return True

            Case AreGraphicalSubObjectsMoved()

                Return False

            Case PasteInitialised

                Return False

            Case StretchableLayoutItemBeingInserted IsNot Nothing

                Return False

            ' Among idle functions, FormatPainter evaluates without a surface test, while
            ' LinkWith, AddRail and AddWireDuct evaluate with one. Any other non-empty idle
            ' function turns evaluation off.
            Case CurrentIdleFunction = "FormatPainter"

                SurfaceTest = False
                Return True

            Case CurrentIdleFunction = "LinkWith"

                SurfaceTest = True
                Return True

            Case CurrentIdleFunction = "AddRail"

                SurfaceTest = True
                Return True

            Case CurrentIdleFunction = "AddWireDuct"

                SurfaceTest = True
                Return True

            Case CurrentIdleFunction <> ""

                Return False

            Case RotateEnabled

                Return False

            Case ObjectInCreation IsNot Nothing

                Return False

            ' When this branch is reached ObjectInCreation is already Nothing, so in practice only
            ' ViewInAction decides it.
            Case (ObjectInCreation Is Nothing) And (GetView.ViewInAction IsNot Nothing)

                Return False

            Case ThumbnailInsertPending

                Return False

            Case ListBlockBeingInserted IsNot Nothing

                Return False

            ' During a pending layout on a Sheet subclass, SurfaceTest is set but False is
            ' returned, so the caller gets the flag without hover evaluation.
            Case LayoutPending AndAlso CType(MainVeltaNoGraphicalElement, ElviNo.VeltaNoWorkObject).Class.IsSubClassOf("Sheet", True)

                SurfaceTest = True
                Return False

            Case Else

                Return True

        End Select
    End Function

    Private Function IsEnforedLayoutInstancedMoved() As Boolean
        ' This only counts while the mouse has moved. Scanning stops with False at the first
        ' selected item that is not a VeltaNoGraphicalEditorItem, so an enforced instance
        ' listed after such an item is not found.
        If MouseDelta.IsEmpty Then Return False
        For Each MyVeltaNoItem As IVeltaNoUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
            Dim MyVeltaNoGraphicalEditorITem As VeltaNoGraphicalEditorItem = TryCast(MyVeltaNoItem, VeltaNoGraphicalEditorItem)
            If MyVeltaNoGraphicalEditorITem Is Nothing Then Return False
            ' Graphical editor items whose source is not a layout instance are passed over, and
            ' the scan goes on.
            Dim MyVeltaNoInstance As VeltaNoLayoutInstance = TryCast(MyVeltaNoGraphicalEditorITem.SourceVeltaNoObject, VeltaNoLayoutInstance)
            If MyVeltaNoInstance IsNot Nothing Then
                If MyVeltaNoInstance.EnforcedParent Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Private Function AreGraphicalSubObjectsMoved() As Boolean
        Dim MyView As VeltaNoView = GetView
        Dim VeltaNoForm As VeltaNoEditorForm = MyView.ParentVeltaNoEditorForm
        If VeltaNoForm Is Nothing Then Return False
        ' When the root item is selected, the result is False whatever the sub-object selection
        ' is.
        If RootGraphicalEditorItem.Selected Then Return False


        ' True only when the form has at least one selected graphical object and the mouse has
        ' moved since the last delta was taken.
        If VeltaNoForm.SelectedGraphicaObjects.Count > 0 Then

            If Not MouseDelta.IsEmpty Then

                Return True

            End If
        End If
        Return False
    End Function

    Private Function IsViewGraphicallyEditable() As Boolean
        Dim MyView As VeltaNoView = GetView
        Dim VeltaNoForm As VeltaNoEditorForm = MyView.ParentVeltaNoEditorForm
        If VeltaNoForm Is Nothing Then Return False
        ' Editing is allowed only in the view that the form's view tray reports as active, so
        ' inactive split views never pass.
        If MyView Is VeltaNoForm.MainEditorContainer.ViewTray.ActiveView Then Return True
        Return False
    End Function

    Private Function LayoutInstanceMoved() As Boolean
        ' Needs a main layout block, an editor form, and a form-reported selection of graphical
        ' editor items. Mouse movement is not checked here.
        If MainLayoutBlock Is Nothing Then Return False
        Dim MyVeltaNoForm As VeltaNoEditorForm = GetView.ParentVeltaNoEditorForm
        If MyVeltaNoForm Is Nothing Then Return False
        If Not MyVeltaNoForm.AreSelectedObjectsGraphicalEditorItems Then Return False
        Return True
    End Function

    Private Sub CreatePendingDrawingObject(ByVal DrawingObjectFunctionCall As String)
        ' The session call is made before the switch, so it happens even for an unrecognised name
        ' or when CreateImage exits early.
        VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("CreatePendingDrawingObject", True)
        ' Each recognised name builds a new object owned by the main element and passes it to
        ' SetObjectCreationMode. The second argument is 2 for most shapes, 3 for arc and
        ' dimension, 1 for text and cross-reference, and -1 for polyline, spline and revision
        ' cloud. Any other name does nothing further.
        Select Case DrawingObjectFunctionCall

            Case "CreateLineSegment"

                SetObjectCreationMode(New VeltaNoLineSegmentObject(MainVeltaNoGraphicalElement), 2)

            Case "CreateRectangle"

                SetObjectCreationMode(New VeltaNoRectangleObject(MainVeltaNoGraphicalElement, "Rectangle object"), 2)

            Case "CreateCircleDiameter"

                SetObjectCreationMode(New VeltaNoCircleDiameterObject(MainVeltaNoGraphicalElement), 2)

            Case "CreateCircleRadius"

                SetObjectCreationMode(New VeltaNoCircleRadiusObject(MainVeltaNoGraphicalElement), 2)

            Case "CreatePolyline"

                SetObjectCreationMode(New VeltaNoPolylineObject(MainVeltaNoGraphicalElement, "Polyline", Nothing, Nothing, LineStyles.Solid, 1, False, False, False), -1)

            Case "CreateSpline"

                SetObjectCreationMode(New VeltaNoSplineObject(MainVeltaNoGraphicalElement, Nothing, Nothing, LineStyles.Solid, 1, False, False, False), -1)

            Case "CreateArc"

                SetObjectCreationMode(New VeltaNoArcObject(MainVeltaNoGraphicalElement), 3)

            Case "CreateEllipse"

                SetObjectCreationMode(New VeltaNoEllipseObject(MainVeltaNoGraphicalElement), 2)

            Case "CreateText"

                SetObjectCreationMode(New VeltaNoTextObject(MainVeltaNoGraphicalElement), 1)

            Case "CreateCrossRef"

                SetObjectCreationMode(New VeltaNoCrossReference(MainVeltaNoGraphicalElement, True), 1)

            Case "CreateImage"

                ' An image can be created only after an image has been chosen. The image path is
                ' the environment's ImagesPath joined directly to the stored relative path, with
                ' no separator added.
                If VeltaNoImageObject.LastSelectedImageFilePath Is Nothing Then Exit Sub
                Dim NewImage As VeltaNoImageObject = New VeltaNoImageObject(MainVeltaNoGraphicalElement, "")
                NewImage.ImagePath = VeltaNoGlobalStuff.Session.Environment(True).ImagesPath & VeltaNoImageObject.LastSelectedImageFilePath
                NewImage.Ratio = VeltaNoImageObject.LastSelectedImageImageRatio
                SetObjectCreationMode(NewImage, 2)

            Case "CreateDimension"

                SetObjectCreationMode(New VeltaNoDimensionObject(MainVeltaNoGraphicalElement), 3)

            Case "CreateRevisionCloud"

                SetObjectCreationMode(New VeltaNoRevisionCloud(MainVeltaNoGraphicalElement, Nothing, Nothing, LineStyles.Solid, 1, False, False, False), -1)

        End Select
    End Sub

    Private Sub SetChamferCorner()
        If GetView Is Nothing Then Exit Sub
        If GetView.ParentVeltaNoEditorForm Is Nothing Then Exit Sub
        If Not GetView.ParentVeltaNoEditorForm.IsSelectedObjectRectangleObject Then Exit Sub

        ' The chamfer radius is half the straight-line distance from the elastic start point to
        ' the scaled mouse position. For example, start (0,0) and mouse (30,40) give a distance of
        ' 50 and a radius of 25.
        Dim MousePos As Point = RootGraphicalEditorItem.GetScaledMousePosition(CurrentMousePosition, False)
        Dim X As Double = Math.Sqrt(((ParentVeltaNoContainer.ParentVeltaNoForm.ElasticStartPoint.Position(GetView, MousePos).X - MousePos.X) ^ 2) +
                          ((ParentVeltaNoContainer.ParentVeltaNoForm.ElasticStartPoint.Position(GetView, MousePos).Y - MousePos.Y) ^ 2))
        ' Selected items whose source is not a rectangle are skipped. Every selected rectangle
        ' gets the same radius.
        For Each SelectedVeltaNoItem As IVeltaNoGraphicalEditorItem In GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList
            Dim SelectedRectangle As VeltaNoRectangleObject = TryCast(SelectedVeltaNoItem.SourceVeltaNoObject, VeltaNoRectangleObject)
            If SelectedRectangle Is Nothing Then Continue For
            SelectedRectangle.ChamferedCornerRadius = CInt(X / 2)
        Next
        ' The first selected item is assigned again directly. This cast expects that item's source
        ' to be a rectangle.
        Dim MyRectangle As VeltaNoRectangleObject = CType(GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.Item(0).SourceVeltaNoObject, VeltaNoRectangleObject)
        MyRectangle.ChamferedCornerRadius = CInt(X / 2)
    End Sub

    Private Sub SetTextMaxWidthWithMouseWheel(ByVal MouseWheelDelta As Integer)
        If GetView Is Nothing Then Exit Sub
        If GetView.ParentVeltaNoEditorForm Is Nothing Then Exit Sub
        Dim SelectedText As VeltaNoTextObject = GetView.ParentVeltaNoEditorForm.GetSelectedTextObject()
        If SelectedText Is Nothing Then Exit Sub
        Dim MinimalMoveIncrement As Integer = GetMinimalMoveIncrement()
        ' Dividing the magnitude by the value turns any non-zero delta into +1 or −1. Each wheel
        ' event therefore changes MaxWidth by one minimal move increment whatever the notch size:
        ' a delta of −120 shrinks it by one increment.
        SelectedText.MaxWidth += CInt(Math.Abs(MouseWheelDelta) / MouseWheelDelta) * MinimalMoveIncrement
        Invalidate()
    End Sub

    Private Sub ChamferCornersWithMouseWheel(ByVal MouseWheelDelta As Integer)
        If GetView Is Nothing Then Exit Sub
        If GetView.ParentVeltaNoEditorForm Is Nothing Then Exit Sub
        If Not GetView.ParentVeltaNoEditorForm.IsSelectedObjectRectangleObject Then Exit Sub
        For Each SelectedItem As VeltaNoGraphicalEditorItem In GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList
            Dim MyRectangle As VeltaNoRectangleObject = TryCast(SelectedItem.SourceVeltaNoObject, VeltaNoRectangleObject)
            If MyRectangle IsNot Nothing Then
                ' The radius moves opposite to the wheel by half the delta: +120 lowers it by 60,
                ' and −120 raises it by 60.
                MyRectangle.ChamferedCornerRadius -= CInt(MouseWheelDelta / 2)
            End If
        Next
        Invalidate()
    End Sub
    ''' <summary>
    ''' Rotates an object or a set of objects with the mouse wheel.
    ''' Increments of 45 degrees or increments 10 degrees 
    ''' when the shift key is depressed when using the mouse wheel.
    ''' </summary>
    ''' <param name="MouseWheelDelta"></param>
    Private Sub RotateWithMouseWheel(ByVal MouseWheelDelta As Integer)
        Try

            'If we rotate with the lower wheel then we turn the other way.
            'So we need to change the sign of the mouseWHeeldelta.
            If GetView Is Nothing Then Exit Sub
            If GetView.ParentVeltaNoEditorForm Is Nothing Then Exit Sub
            If Not GetView.ParentVeltaNoEditorForm.AreSelectedObjectsGraphicalElements Then Exit Sub
            ' AngleChange is the sign of the delta, +1 or −1.
            Dim AngleChange As Integer = CInt(Math.Abs(MouseWheelDelta) / MouseWheelDelta)
            For Each SelectedItem As IVeltaNoUIItem In GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList
                Dim LocalSelectedItem As VeltaNoGraphicalEditorItem = TryCast(SelectedItem, VeltaNoGraphicalEditorItem)
                If LocalSelectedItem IsNot Nothing Then
                    ' With Shift held, each event subtracts 45 degrees times the sign; without
                    ' Shift it subtracts 10 degrees. A positive delta therefore lowers the angle.
                    Select Case My.Computer.Keyboard.ShiftKeyDown

                        Case True
                            Dim VeltaNoGraphicalElement As VeltaNoGraphicalElement = LocalSelectedItem.SourceVeltaNoGraphicalElement
                            VeltaNoGraphicalElement.Angle(Nothing) = VeltaNoGraphicalElement.Angle(Nothing) - (AngleChange * 45)

                        Case False

                            Dim VeltaNoGraphicalElement As VeltaNoGraphicalElement = LocalSelectedItem.SourceVeltaNoGraphicalElement
                            VeltaNoGraphicalElement.Angle(Nothing) = VeltaNoGraphicalElement.Angle(Nothing) - (AngleChange * 10)

                    End Select
                End If
            Next
            ' Any exception ends the method silently. Items already rotated keep their new angle,
            ' and Invalidate is skipped.
            Invalidate()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' If inside a sub grid we change the scale. 1 = 12mm unscaled font.
    ''' </summary>
    ''' <param name="MouseWheelDelta"></param>
    Private Sub ScalingWithMouseWheel(ByVal MouseWheelDelta As Integer)
        For Each SelectedItem As IVeltaNoUIItem In GetView.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList
            Dim LocalSelectedItem As VeltaNoGraphicalEditorItem = TryCast(SelectedItem, VeltaNoGraphicalEditorItem)
            If LocalSelectedItem IsNot Nothing Then
                ' Only elements whose Scale property is writable for that element are changed.
                ' Others in the selection are left as they are.
                If Not LocalSelectedItem.SourceVeltaNoGraphicalElement.Class.GetPropertyDefinitionByName("Scale", True).IsReadOnlyProperty(LocalSelectedItem.SourceVeltaNoGraphicalElement) Then

                    Dim VeltaNoGraphicalElement As VeltaNoGraphicalElement = LocalSelectedItem.SourceVeltaNoGraphicalElement
                    ' Scale moves by delta/12000, so one standard 120 notch changes it by 0.01.
                    VeltaNoGraphicalElement.Scale(1) = VeltaNoGraphicalElement.Scale(1) + CSng(MouseWheelDelta / 12000)

                End If
            End If
        Next
        Invalidate()
    End Sub

    ''' <summary>
    ''' Shadows hides the base method instead of overriding it. A call made through a PictureBox or
    ''' Control reference runs only the base Invalidate and skips the status bar refresh.
    ''' </summary>
    Public Shadows Sub Invalidate()
        MyBase.Invalidate()
        Dim VeltaNoView As VeltaNoView = GetView
        If VeltaNoView Is Nothing Then Exit Sub
        If GetView.ParentVeltaNoForm IsNot Nothing Then
            GetView.ParentVeltaNoForm.InvalidateStatusBar()
        End If
    End Sub

    ''' <summary>
    ''' For each key object in the form's option/revision map, draws its listed objects in that
    ''' key's HighlightedColor. One brush is created per key and disposed after its list is done.
    ''' </summary>
    Private Sub DrawHighlightedObjects(GraphicalDisplayGraphics As Graphics)
        Dim VeltaNoDictionary As New VeltaNoDictionary
        VeltaNoDictionary.Add(RootGraphicalEditorItem.SourceVeltaNoGraphicalElement, "")
        For Each Kvp As KeyValuePair(Of VeltaNoObject, VeltaNoDictionary) In GetView.ParentVeltaNoForm.ObjectsPerOptionOrRevision
            Dim CurrentObject As VeltaNoObject = Kvp.Key
            Dim CurrentObjectList As VeltaNoDictionary = Kvp.Value
            Dim CurrentBrush As New SolidBrush(CurrentObject.HighlightedColor)
            For Each DoL As VeltaNoBaseObject In CurrentObjectList.List
                Dim DrawingObject As VeltaNoObject = DoL
                Dim ConnectionObject As VeltaNoConnection = TryCast(DrawingObject, VeltaNoConnection)
                Dim GraphicalObject As VeltaNoGraphicalElement = TryCast(DrawingObject, VeltaNoGraphicalElement)
                ' Connections and non-graphical objects are skipped. Only elements whose top-level
                ' parent is this display's main element are drawn, once for each graphical context
                ' the root element returns.
                If ConnectionObject Is Nothing Then
                    If GraphicalObject IsNot Nothing Then
                        If (GraphicalObject.TopLevelParentGraphicalElement Is MainVeltaNoGraphicalElement) Then
                            For Each MyList As VeltaNoDictionary In CType(RootGraphicalEditorItem.SourceVeltaNoGraphicalObject, VeltaNoGraphicalElement).GetGraphicalContextForObject(GraphicalObject, Nothing, Nothing)
                                GraphicalObject.DrawHighlighted(MyList, GraphicalDisplayGraphics, ZoomRatio, BackColor, True, OffSet, CurrentBrush, 0, 1, Nothing, MainVeltaNoGraphicalElement.GetCurrentOffset(ZoomRatio, Nothing))
                            Next
                        End If
                    End If
                End If
            Next
            CurrentBrush.Dispose()
        Next
    End Sub

    Private Sub DrawOPRInsertionCircle(GraphicalDisplayGraphics As Graphics)
        ' Picks the candidate position nearest the last scaled mouse position and highlights it.
        ' The result is kept in OPRInsertionPointClosestToCursor, which is cleared at the start,
        ' so other code can read the choice after a paint.
        If Not OPRInsertionProcessEnabled Then Return
        Dim MyTopLevelObject As VeltaNoGraphicalObject = CType(RootGraphicalEditorItem.SourceVeltaNoGraphicalObject, VeltaNoGraphicalElement).TopLevelParentGraphicalObject
        If MyTopLevelObject.OPRPotentialPositions Is Nothing Then Exit Sub
        If MyTopLevelObject.OPRPotentialPositions.Count = 0 Then Exit Sub
        Dim MinimalDistance As Double = -1
        OPRInsertionPointClosestToCursor = Nothing
        For Each VeltaNoConnectionPoint As VeltaNoConnectionPoint In MyTopLevelObject.OPRPotentialPositions
            Dim Distance As Double = VeltaNoConnectionPoint.GetDistanceFrom(MyTopLevelObject, LastScaledMousePosition)
            ' The -1 sentinel marks the first candidate as the starting best. A later candidate
            ' replaces it only if strictly closer, so on a tie the earliest in the list wins.
            If MinimalDistance = -1 Then
                MinimalDistance = Distance
                OPRInsertionPointClosestToCursor = VeltaNoConnectionPoint
            Else
                If Distance < MinimalDistance Then
                    MinimalDistance = Distance
                    OPRInsertionPointClosestToCursor = VeltaNoConnectionPoint
                End If
            End If
        Next
        If OPRInsertionPointClosestToCursor IsNot Nothing Then
            If SourceOPRForInsertionProcess IsNot Nothing Then
                ' The highlight is suppressed when the nearest point has the same index and
                ' top-level parent as the source's own position. The field still holds that point.
                If OPRInsertionPointClosestToCursor.Index(MyTopLevelObject) = SourceOPRForInsertionProcess.Position.Index(MyTopLevelObject) Then
                    If CType(OPRInsertionPointClosestToCursor, VeltaNoGraphicalElement).TopLevelParentGraphicalObject Is CType(SourceOPRForInsertionProcess, VeltaNoGraphicalElement).TopLevelParentGraphicalObject Then
                        Exit Sub
                    End If
                End If
            End If
            OPRInsertionPointClosestToCursor.DrawConnectionPointHighlight(MyTopLevelObject, GraphicalDisplayGraphics, ZoomRatio, False, BackColor, OffSet, True, MainVeltaNoGraphicalElement.GetCurrentOffset(ZoomRatio, Nothing))
        End If
    End Sub

    Private Sub DrawGraphicalObjectToImplementIfRequired(ByVal GraphicalDisplayGraphics As Graphics)
        Dim MySheet As VeltaNoSheet = TryCast(MainVeltaNoGraphicalElement, VeltaNoSheet)
        Dim MyGraphicalGrouping As VeltaNoGraphicalGrouping = TryCast(MainVeltaNoGraphicalElement, VeltaNoGraphicalGrouping)
        ' Runs only when the main element is a sheet or a graphical grouping, the editor form has
        ' something queued, and the mouse is over the display.
        If (MySheet Is Nothing) AndAlso (MyGraphicalGrouping Is Nothing) Then Return
        Dim VeltaNoEditorForm As VeltaNoEditorForm = Me.GetView.ParentVeltaNoEditorForm
        If VeltaNoEditorForm Is Nothing Then Exit Sub
        If VeltaNoEditorForm.GraphicalObjectsToImplement.Count = 0 Then Exit Sub
        If Not MouseOverDisplay Then Exit Sub
        Dim MyForm As VeltaNoEditorForm = TryCast(GetView.ParentVeltaNoForm, VeltaNoEditorForm)
        Dim MousePosition As Point = CurrentMousePosition
        ' Y is flipped from screen to bottom-up pixels: Height 600 and mouse Y 100 give 500.
        Dim TopLeft As Point = New Point(MousePosition.X, Height - MousePosition.Y)
        Dim VeltaNoDictionary As New VeltaNoDictionary
        VeltaNoDictionary.Add(RootGraphicalEditorItem.SourceVeltaNoGraphicalElement, "")
        ' Only the first queued object is drawn, at the cursor. If it is not a graphical object,
        ' nothing is drawn.
        Dim ToImplement As VeltaNoGraphicalObject = TryCast(VeltaNoEditorForm.GraphicalObjectsToImplement.List.Item(0), VeltaNoGraphicalObject)
        If ToImplement Is Nothing Then Exit Sub
        ToImplement.DrawSelected(VeltaNoDictionary, GraphicalDisplayGraphics, ZoomRatio, BackColor, GetView.IsActiveView, TopLeft, True, True, True, 0, 1, Nothing, Nothing)
    End Sub

    Private Sub DrawPendingLayout(ByVal GraphicalDisplayGraphics As Graphics)
        ' While the control holds mouse capture, no preview is drawn.
        If Capture Then Exit Sub
        If LayoutPending Then
            If MouseOverDisplay Then

                Dim MousePosition As Point = CurrentMousePosition
                Dim TopLeft As Point = New Point(MousePosition.X, Height - MousePosition.Y)

                Dim PendingBlock As VeltaNoLayoutBlock = TryCast(MainVeltaNoGraphicalElement, VeltaNoLayoutBlock)
                If PendingLayout IsNot Nothing Then
                    ' The drawing context holds the root element and the pending layout itself.
                    ' The preview is drawn from the flipped cursor position so it follows the
                    ' mouse.
                    Dim VeltaNoDictionary As New VeltaNoDictionary
                    VeltaNoDictionary.Add(RootGraphicalEditorItem.SourceVeltaNoGraphicalElement, "")
                    VeltaNoDictionary.Add(PendingLayout, "")

                    PendingLayout.DrawSelectedFromInstance(VeltaNoDictionary, GraphicalDisplayGraphics, ZoomRatio, BackColor, VeltaNoLayoutBlock.Layers.Graphical,
                                                           GetView.IsActiveView, TopLeft, True, False, True, 0, 1, Nothing, Nothing, False, True)


                End If
            End If
        End If
    End Sub
#End Region

End Class
