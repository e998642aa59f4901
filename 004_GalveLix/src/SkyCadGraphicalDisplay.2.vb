#Region " Imports "

Imports System.Drawing.Drawing2D
Imports WW
Imports System.Windows.Forms
Imports ElviNo
Imports ElviNo.SkyCadInterfaces
#End Region

Partial Public Class SkyCadGraphicalDisplay
    Inherits PictureBox
    Implements ISkyCadScrollableControl
    Implements ISkyCadGraphicalDisplay


#Region " Properties "

    Private Function GetTextMaxWidthDelta() As Integer
        If SelectedTextFromMaxWidthCorner Is Nothing Then Return 0
        ' Straight-line distance from the anchor point to the current scaled mouse position.
        Dim NewDistance As Double = Math.Sqrt((LastScaledMousePosition.X - MousePositionOnSelectedTextFromMaxWidthCorner.X) ^ 2 + _
                    (LastScaledMousePosition.Y - MousePositionOnSelectedTextFromMaxWidthCorner.Y) ^ 2)
        ' The reference point 2000 units to the right gives a horizontal line through the anchor,
        ' so the angle is measured from the X axis.
        Dim NewAngle As Single = SkyCadGraphicalObject.GetAngleBetweenLines(New Point(MousePositionOnSelectedTextFromMaxWidthCorner.X + 2000, MousePositionOnSelectedTextFromMaxWidthCorner.Y), _
                                                                        MousePositionOnSelectedTextFromMaxWidthCorner, LastScaledMousePosition, True)
        ' Subtracting the text's own angle in this context makes the angle relative to the text's
        ' baseline.
        Dim RelativeAngle As Single = NewAngle - DirectCast(SelectedTextFromMaxWidthCorner.SourceTextObject, SkyCadGraphicalElement).GetContextAngle(SelectedTextFromMaxWidthCorner.GraphicalContext, False, False)
        ' Projects the distance onto the text's X axis. For example, a distance of 100 at a
        ' relative angle of 60 degrees gives 50. The Double result is rounded to an Integer on
        ' assignment.
        Dim XDelta As Integer = Math.Cos(Math.PI / 180 * RelativeAngle) * NewDistance
        Return XDelta
    End Function

    ''' <summary>
    ''' The delta is taken against the MousePositionBeforeMove member.
    ''' </summary>
    Private Sub Pan(ByVal CurrentUnadjustedMousePosition As Point, ByVal MousePositionBeforeMove As Point)
        Dim XMovement As Integer = CurrentUnadjustedMousePosition.X - Me.MousePositionBeforeMove.X
        Dim YMovement As Integer = CurrentUnadjustedMousePosition.Y - Me.MousePositionBeforeMove.Y
        Pan(New Point(XMovement, YMovement))
    End Sub

    Private Sub Pan(ByVal MouseDelta As Point)
        Dim XMovement As Integer = MouseDelta.X
        Dim YMovement As Integer = MouseDelta.Y
        ' A zero delta never reaches the container. With no parent container, panning does
        ' nothing.
        If MouseDelta.X = 0 And MouseDelta.Y = 0 Then Exit Sub
        If ParentSkyCadContainer IsNot Nothing Then
            ParentSkyCadContainer.ManualMoveDisplay(MouseDelta.X, MouseDelta.Y)
        End If
    End Sub

    Private Sub ProcessRotateObject(AdjustedMouseLocation As Point)
        If GetView Is Nothing Then Exit Sub
        If GetView.ParentSkyCadEditorForm Is Nothing Then Exit Sub
        If Not GetView.ParentSkyCadEditorForm.CheckForRotateEnable Then
            Exit Sub
        End If
        ' Refresh stays suspended after this method. Nothing here sets it back.
        SkyCadGlobalStuff.Session.SuspendRefresh = True
        RotateCurrentMousePosition = AdjustedMouseLocation
        AngleDeltaValue = GetAngleBetweenLines()
        Dim SelectedItem As SkyCadGraphicalEditorItem = TryCast(GetView.ParentSkyCadUI.SelectedSkyCadUIItems(0), SkyCadGraphicalEditorItem)
        ' VB Mod keeps the sign of the dividend: 370 becomes 10, while -30 stays -30.
        SelectedItem.SourceSkyCadGraphicalElement.Angle() = (InitialAngleValue + AngleDeltaValue) Mod 360
    End Sub

    ''' <summary>
    ''' Because And binds tighter than Or, the click position is recaptured when nothing is being
    ''' inserted or created, or when the initial construction points of the created object don't
    ''' exist yet.
    ''' </summary>
    Private Sub ResetPreviousPositions(ByVal AdjustedMouseLocation As Point)
        PreviousMousePosition = AdjustedMouseLocation
        If StretchableLayoutItemBeingInserted Is Nothing And ObjectInCreation Is Nothing Or Not InitialObjectInCreationConstructionPointsCreated Then AdjustedlMouseClickPositionBeforeMove = RootGraphicalEditorItem.GetScaledMousePosition(AdjustedMouseLocation, True)
    End Sub

    ''' <summary>
    ''' Walks up the parent chain and returns the first parent whose type is exactly
    ''' SkyCadContainer. A subclass does not match. Returns Nothing when no ancestor matches.
    ''' </summary>
    Private Function GetSkyCadContainer(ByVal ChildObject As Control) As SkyCadContainer
        Dim FinalResult As SkyCadContainer = Nothing

        If ChildObject.Parent IsNot Nothing Then
            If ChildObject.Parent.GetType Is GetType(SkyCadContainer) Then
                FinalResult = ChildObject.Parent
            Else
                FinalResult = GetSkyCadContainer(ChildObject.Parent)
            End If

        End If
        Return FinalResult
    End Function

    ''' <summary>
    ''' Normalises two corners in any order into a rectangle anchored at its minimum corner. Without
    ''' inversion, (10,50) and (30,20) give X=10, Y=20, Width=20, Height=30. With inversion on a
    ''' control 100 high, the Y values become 50 and 80, so Y=50 and Height=30.
    ''' </summary>
    Private Function GetRectangleFromTwoPoints(Point1 As Point, Point2 As Point, Optional InvertCoordinates As Boolean = True) As Rectangle
        If InvertCoordinates Then
            Point1.Y = Me.Height - Point1.Y
            Point2.Y = Me.Height - Point2.Y
        End If
        Dim FinalResult As Rectangle
        Select Case Point2.X < Point1.X
            Case True : FinalResult.X = Point2.X
            Case False : FinalResult.X = Point1.X
        End Select
        Select Case Point2.Y < Point1.Y
            Case True : FinalResult.Y = Point2.Y
            Case False : FinalResult.Y = Point1.Y
        End Select
        FinalResult.Width = Math.Abs(Point1.X - Point2.X)
        FinalResult.Height = Math.Abs(Point1.Y - Point2.Y)
        Return FinalResult
    End Function

    Private Function GetZoomRectangle(FirstPoint As Point, SecondPoint As Point) As Rectangle
        Dim FinalResult As Rectangle = GetRectangleFromTwoPoints(FirstPoint, SecondPoint, False)
        Dim ScaledLocation As Point = FinalResult.Location
        ScaledLocation.Offset(MainSkyCadGraphicalElement.GetCurrentOffset)
        Return FinalResult
    End Function

    Private Sub ShowDisabled()
        ' Nothing is hidden or changed while a threading process is running.
        If ParentSkyCadContainer IsNot Nothing And Not SkyCadThreadingProcess.ThreadingInProcess Then
            ParentSkyCadContainer.RealArea.Visible = False
            ParentSkyCadContainer.VerticalScrollBar.Visible = False
            ParentSkyCadContainer.HorizontalScrollBar.Visible = False
            Dim DefaultSkyCadWorkObject As SkyCadWorkObject = Nothing
            If SourceSkyCadObject IsNot Nothing Then
                DefaultSkyCadWorkObject = TryCast(SourceSkyCadObject.RefreshObject, SkyCadWorkObject)
            End If

            Dim DefaultSkyCadLayoutInstance As SkyCadLayoutInstance = TryCast(SourceSkyCadObject, SkyCadLayoutInstance)
            ' Background image priority: the work object behind the source's RefreshObject, then
            ' the parent work object of a layout instance, otherwise no image.
            Select Case True
                Case DefaultSkyCadWorkObject IsNot Nothing
                    ParentSkyCadContainer.SetBackGroundImage(DefaultSkyCadWorkObject.WorkObjectImage)
                Case DefaultSkyCadLayoutInstance IsNot Nothing AndAlso DefaultSkyCadLayoutInstance.InstanceOf IsNot Nothing AndAlso _
                DirectCast(DefaultSkyCadLayoutInstance.InstanceOf, SkyCadWorkObject).ParentWorkObject IsNot Nothing
                    ParentSkyCadContainer.SetBackGroundImage(DirectCast(DefaultSkyCadLayoutInstance.InstanceOf, SkyCadWorkObject).ParentWorkObject.WorkObjectImage)
                Case Else
                    ParentSkyCadContainer.SetBackGroundImage(Nothing)
            End Select
        End If
    End Sub

    Private Sub ShowEnabled()
        Try
            If MainSkyCadGraphicalElement IsNot Nothing Then
                BackColor = DirectCast(MainSkyCadGraphicalElement, SkyCadWorkObject).Environment.BackColor
            End If
            ' The container is only reset when the real area is currently hidden, so repeated
            ' calls don't re-zoom the view.
            If ParentSkyCadContainer IsNot Nothing And Not ParentSkyCadContainer.RealArea.Visible Then
                ParentSkyCadContainer.RealArea.Visible = True
                ParentSkyCadContainer.VerticalScrollBar.Visible = False
                ParentSkyCadContainer.HorizontalScrollBar.Visible = False
                ParentSkyCadContainer.ZoomAll(False)
                If SourceSkyCadDrawingImport IsNot Nothing Then
                    ' A drawing import renders itself and returns, so Invalidate is skipped on
                    ' this path.
                    RenderDrawingImport()
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            ' Any failure while enabling falls back to the disabled view. Invalidate still runs
            ' afterwards.
            ShowDisabled()
        End Try
        Invalidate()
    End Sub

    Private Sub SizeRealArea(Optional ApplyZoomAll As Boolean = False)
        If MainSkyCadGraphicalElement Is Nothing Then Exit Sub
        If ParentSkyCadContainer IsNot Nothing Then
            ' The flag brackets the resize and optional zoom. It is cleared only when both
            ' complete.
            ParentSkyCadContainer.InitialisationOccuring = True
            Width = MainSkyCadGraphicalElement.ExtendedDisplayedArea.Width
            Height = MainSkyCadGraphicalElement.ExtendedDisplayedArea.Height
            ParentSkyCadContainer.RealArea.Visible = True
            If ApplyZoomAll Then ParentSkyCadContainer.ZoomAll(False)
            ParentSkyCadContainer.InitialisationOccuring = False
        End If

    End Sub
    ''' <summary>
    ''' A left click on a construction point captures it. A hit on any other item clears the
    ''' capture, unless an object is being created. A miss leaves the capture unchanged.
    ''' </summary>
    Public Function HitTest(MousePosition As Point, MouseAction As MouseActions, _
    Optional ByVal SurfaceTest As Boolean = False) As SkyCadGraphicalEditorItem
        Dim CurrentResult As SkyCadGraphicalEditorItem = TryCast(RootGraphicalEditorItem.HitTest(MousePosition, SurfaceTest), SkyCadGraphicalEditorItem)
        If CurrentResult IsNot Nothing Then
            Dim ConstructionPointatCurrentLocation As SkyCadConstructionPoint = TryCast(CurrentResult.SourceSkyCadObject, SkyCadConstructionPoint)
            If ConstructionPointatCurrentLocation IsNot Nothing Then
                If MouseAction = MouseActions.LeftMouseButtonClick Then
                    SkyCadConstructionPoint.MouseCapturedConstructionPoint = ConstructionPointatCurrentLocation
                End If
            Else
                If ObjectInCreation Is Nothing Then
                    SkyCadConstructionPoint.MouseCapturedConstructionPoint = Nothing
                End If
            End If
        End If
        Return CurrentResult

    End Function


    Private Sub DrawSelectedObjects(GraphicaldisplayGraphics As Graphics)
        For Each CurrentItem As ISkyCadUIItem In SkyCadGlobalStuff.Session.AllUISelectedItems
            Dim CurrentLibraryEditor As SkyCadLibraryEditor = TryCast(CurrentItem.GetView, SkyCadLibraryEditor)
            ' Items that belong to a library editor view are not drawn on this surface.
            If CurrentLibraryEditor IsNot Nothing Then Continue For
            Dim CurrentGraphicalItem As SkyCadGraphicalEditorItem = TryCast(CurrentItem, SkyCadGraphicalEditorItem)
            If CurrentGraphicalItem IsNot Nothing AndAlso CurrentGraphicalItem.SourceSkyCadGraphicalElement IsNot Nothing Then
                ' Top-level elements are skipped, and so are items that belong to another display.
                If CurrentGraphicalItem.SourceSkyCadGraphicalElement Is CurrentGraphicalItem.SourceSkyCadGraphicalElement.TopLevelParentGraphicalElement Then Continue For
                If CurrentGraphicalItem.ParentGraphicalDisplay IsNot Me Then Continue For
                ' The item is refreshed before its source object is checked, so the check sees the
                ' refreshed state.
                CurrentGraphicalItem.Refresh()
                If CurrentGraphicalItem.SourceSkyCadObject Is Nothing Then Continue For
                CurrentGraphicalItem.DrawSelected(Me, GraphicaldisplayGraphics)
                Continue For
            End If
            Dim CurrentElement As SkyCadGraphicalElement = TryCast(CurrentItem.SourceSkyCadObject, SkyCadGraphicalElement)
            Select Case True
                Case CurrentElement IsNot Nothing
                    If CurrentElement.TopLevelParentGraphicalElement Is CurrentElement Then Continue For
                    For Each CurrentGraphicalContext In MainSkyCadGraphicalElement.GetGraphicalContextForObject(CurrentElement)
                        ' Selected elements without an editor item of their own are drawn once per
                        ' graphical context they appear in.
                        Dim CurrentIndirectSelection As New SkyCadIndirectlySelectedGraphicalEditorItem(CurrentElement, Me, CurrentGraphicalContext)
                        CurrentIndirectSelection.DrawIndirectSelection(GraphicaldisplayGraphics, CurrentMousePosition)
                    Next
                Case Else
                    Dim CurrentSkyCadWorkObject As SkyCadWorkObject = TryCast(CurrentItem.SourceSkyCadObject, SkyCadWorkObject)
                    If CurrentSkyCadWorkObject IsNot Nothing Then
                        For Each CurrentBaseObject In CurrentSkyCadWorkObject.NavigationObjects.List
                            ' Every navigation object must be a SkyCadGraphicalElement, or
                            ' DirectCast throws.
                            Dim CurrentGraphicalElementInNavigationObjects As SkyCadGraphicalElement = DirectCast(CurrentBaseObject, SkyCadGraphicalElement)
                            Dim HeaderSource As SkyCadListHeader = TryCast(CurrentGraphicalElementInNavigationObjects, SkyCadListHeader)
                            Dim HeaderTerminalStripSource As SkyCadTerminalStripListHeader = TryCast(CurrentGraphicalElementInNavigationObjects, SkyCadTerminalStripListHeader)
                            Dim BlockSource As SkyCadListBlock = TryCast(CurrentGraphicalElementInNavigationObjects, SkyCadListBlock)
                            Dim DrawIndirectlySelected As Boolean = False
                            ' Case order matters. A list block is never drawn. A terminal strip
                            ' header is tested before the plain header case, so it is drawn. Other
                            ' headers are not drawn. Any other non-top-level element is drawn.
                            Select Case True
                                Case BlockSource IsNot Nothing
                                    DrawIndirectlySelected = False
                                Case HeaderTerminalStripSource IsNot Nothing
                                    DrawIndirectlySelected = True
                                Case HeaderSource IsNot Nothing
                                    DrawIndirectlySelected = False
                                Case CurrentGraphicalElementInNavigationObjects IsNot Nothing AndAlso Not CurrentGraphicalElementInNavigationObjects.TopLevelParentGraphicalElement Is CurrentGraphicalElementInNavigationObjects
                                    DrawIndirectlySelected = True
                            End Select
                            If Not DrawIndirectlySelected Then Continue For
                            For Each CurrentGraphicalContext In MainSkyCadGraphicalElement.GraphicalContextsForSubGraphicalElement(CurrentGraphicalElementInNavigationObjects)
                                Dim CurrentIndirectSelection As New SkyCadIndirectlySelectedGraphicalEditorItem(CurrentGraphicalElementInNavigationObjects, Me, CurrentGraphicalContext)
                                CurrentIndirectSelection.DrawIndirectSelection(GraphicaldisplayGraphics, CurrentMousePosition)
                            Next
                        Next
                    End If
            End Select

        Next

    End Sub

    Private Sub DrawNavigationObject(GraphicaldisplayGraphics As Graphics)
        If SkyCadGlobalStuff.Session.ActiveUI.SourceNavigationObject Is Nothing Then Exit Sub
        For Each CurrentBaseObject In SkyCadGlobalStuff.Session.ActiveUI.SourceNavigationObject.NavigationObjects.List
            Dim CurrentGraphicalElementInNavigationObjects As SkyCadGraphicalElement = DirectCast(CurrentBaseObject, SkyCadGraphicalElement)
            ' Only navigation objects under this display's root element are drawn here.
            If Not CurrentGraphicalElementInNavigationObjects.TopLevelParentGraphicalElement Is RootGraphicalEditorItem.SourceSkyCadGraphicalElement Then Continue For
            For Each CurrentGraphicalContext In MainSkyCadGraphicalElement.GetGraphicalContextForObject(CurrentGraphicalElementInNavigationObjects)
                Dim CurrentIndirectSelection As New SkyCadIndirectlySelectedGraphicalEditorItem(CurrentGraphicalElementInNavigationObjects, Me, CurrentGraphicalContext)
                CurrentIndirectSelection.DrawIndirectSelection(GraphicaldisplayGraphics, CurrentMousePosition)
            Next
        Next

    End Sub

    Public Sub InvertGraphicsCoordinates(GraphicalDisplayGraphics As Graphics)
        SkyCadGlobalStuff.Session.InvertGraphicsCoordinates(GraphicalDisplayGraphics, SourceSkyCadGraphicalElement)
        ' Records that this Graphics has been flipped, so later drawing can tell which coordinate
        ' system is active.
        CoordinatesInverted = True
    End Sub

    Private Sub DrawMouseOverObject(GraphicaldisplayGraphics As Graphics)
        If MouseOverItem Is Nothing Then Exit Sub
        If MouseOverItem.SourceSkyCadObject Is Nothing Then Exit Sub
        ' Construction points are left to DrawMouseOverConstructionPoint, so each kind can be
        ' drawn at its own point in the paint order.
        If TypeOf MouseOverItem.SourceSkyCadObject Is SkyCadConstructionPoint Then Exit Sub
        ' The hover highlight is suppressed while a stretchable layout item is being inserted.
        If StretchableLayoutItemBeingInserted IsNot Nothing Then Exit Sub
        If MouseOverItem.SourceSkyCadObject.RefreshObject Is Nothing Then Exit Sub
        MouseOverItem.DrawMouseOver(GraphicaldisplayGraphics)
    End Sub

    Private Sub DrawMouseOverConstructionPoint(GraphicaldisplayGraphics As Graphics)
        If MouseOverItem Is Nothing Then Exit Sub
        If MouseOverItem.SourceSkyCadObject Is Nothing Then Exit Sub
        If Not TypeOf MouseOverItem.SourceSkyCadObject Is SkyCadConstructionPoint Then
            Exit Sub
        End If
        If StretchableLayoutItemBeingInserted IsNot Nothing Then Exit Sub
        If MouseOverItem.SourceSkyCadObject.RefreshObject Is Nothing Then Exit Sub
        MouseOverItem.DrawMouseOver(GraphicaldisplayGraphics)
    End Sub

    Private Function GetInvertCoordinatesArea(SourceArea As Rectangle) As Rectangle
        Dim FinalResult As New Rectangle(SourceArea.Location, SourceArea.Size)
        ' Flips a rectangle between top-left and bottom-left origin. On a control 100 high, Y=10
        ' with Height=20 becomes Y=70.
        FinalResult.Y = Me.Height - FinalResult.Y - FinalResult.Height
        Return FinalResult
    End Function

    Private Sub SetMouseDelta(RelativeMousePosition As Point)
        Try
            ' A zoom window drag produces no object delta.
            If ZoomWindowEnabled Then Exit Sub
            ' The delta is measured from the click position stored before the move, not from the
            ' previous mouse position.
            Dim MouseDeltaValue As New Point(RelativeMousePosition.X - AdjustedlMouseClickPositionBeforeMove.X, _
                         RelativeMousePosition.Y - AdjustedlMouseClickPositionBeforeMove.Y)
            SkyCadGlobalStuff.MouseDelta = MouseDeltaValue
            ' Early exits from here on leave the global delta set. Only the full path and the
            ' exception path clear it.
            If MouseOverItem Is Nothing And ObjectInCreation Is Nothing And StretchableLayoutItemBeingInserted Is Nothing Then Exit Sub
            ' While nothing is being created or inserted, the capture follows the hovered item. It
            ' becomes Nothing if that item is not a construction point.
            If ObjectInCreation Is Nothing And StretchableLayoutItemBeingInserted Is Nothing Then SkyCadConstructionPoint.MouseCapturedConstructionPoint = TryCast(MouseOverItem.SourceSkyCadObject, SkyCadConstructionPoint)
            If SkyCadConstructionPoint.MouseCapturedConstructionPoint Is Nothing Then Exit Sub
            If Not SkyCadConstructionPoint.MouseCapturedConstructionPoint.ParentStretchableLayoutInstance Is Nothing Then
                Dim MouseOverGraphicalEditorItem As SkyCadGraphicalEditorItem = TryCast(MouseOverItem, SkyCadGraphicalEditorItem)
                If MouseOverGraphicalEditorItem IsNot Nothing Then
                    Dim CurrentDictionary As New SkyCadDictionary(MouseOverGraphicalEditorItem.GraphicalContext)
                    ' Points of a stretchable layout instance only move along the directions its
                    ' orientation allows in this context.
                    SkyCadConstructionPoint.ConstructionPointMouseDelta = SkyCadConstructionPoint.MouseCapturedConstructionPoint.ParentStretchableLayoutInstance.FilterDeltaAcordingToOrientation(SkyCadGlobalStuff.MouseDelta, CurrentDictionary)
                End If
            Else
                SkyCadConstructionPoint.ConstructionPointMouseDelta = SkyCadGlobalStuff.MouseDelta
            End If
            ' These cases override the delta computed above.
            Select Case True
                Case ObjectInCreation IsNot Nothing
                    SkyCadConstructionPoint.ConstructionPointMouseDelta = RootGraphicalEditorItem.ResetDeltaAccordingToRatio(DirectCast(SkyCadConstructionPoint.MouseCapturedConstructionPoint, SkyCadGraphicalElement).ParentGraphicalElement.Ratio, Me.MouseDelta)
                Case StretchableLayoutItemBeingInserted IsNot Nothing
                    ' Holding Shift keeps the free delta. Otherwise the movement is snapped
                    ' orthogonally from the origin.
                    If Not My.Computer.Keyboard.ShiftKeyDown Then
                        SkyCadConstructionPoint.ConstructionPointMouseDelta = GetOrthogonalPoint(New Point(0, 0), SkyCadGlobalStuff.MouseDelta)
                    End If
            End Select
            ' The global delta is only meant to be valid during this call, so it is cleared on
            ' both the normal path and the exception path.
            SkyCadGlobalStuff.MouseDelta = Nothing
        Catch ex As Exception
            SkyCadGlobalStuff.MouseDelta = Nothing
        End Try
    End Sub

#End Region


End Class
