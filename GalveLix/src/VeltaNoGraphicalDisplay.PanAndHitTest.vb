' Handles the display's pan, rotate and hit-test input, converts between the control's top-down
' pixels and the drawing's bottom-up coordinates, and paints the selection and hover overlays.
' Mouse handlers feed positions into SetMouseDelta, HitTest, Pan and ProcessRotateObject. These
' share the static VeltaNoConstructionPoint.MouseCapturedConstructionPoint and the global
' VeltaNoGlobalStuff.MouseDelta with other code. The Draw* methods run while painting, each adding
' one overlay layer to the supplied Graphics. ShowDisabled and ShowEnabled switch the parent
' container between a static background image and the live, zoomed drawing area.
#Region " Imports "

Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
#End Region

Partial Public Class VeltaNoGraphicalDisplay
    Inherits PictureBox
    Implements IVeltaNoScrollableControl
    Implements IVeltaNoGraphicalDisplay


#Region " Properties "

    ''' <summary>
    ''' Returns how far the mouse lies along the text's own axis, measured from the stored corner
    ''' point: the straight-line distance is projected onto that axis with a cosine. Example: a
    ''' distance of 100 and an angle of 60 degrees relative to the text give cos 60 × 100 = 50. The
    ''' Double result is rounded to Integer on return. With no text being resized, the result is 0.
    ''' </summary>
    Private Function GetTextMaxWidthDelta() As Integer
        If SelectedTextFromMaxWidthCorner Is Nothing Then Return 0
        Dim NewDistance As Double = Math.Sqrt((LastScaledMousePosition.X - MousePositionOnSelectedTextFromMaxWidthCorner.X) ^ 2 + _
                    (LastScaledMousePosition.Y - MousePositionOnSelectedTextFromMaxWidthCorner.Y) ^ 2)
        ' The reference line runs from the corner point to a point 2000 units to its right, so the
        ' angle is measured against the horizontal.
        Dim NewAngle As Single = VeltaNoGraphicalObject.GetAngleBetweenLines(New Point(MousePositionOnSelectedTextFromMaxWidthCorner.X + 2000, MousePositionOnSelectedTextFromMaxWidthCorner.Y), _
                                                                        MousePositionOnSelectedTextFromMaxWidthCorner, LastScaledMousePosition, True)
        ' Subtracting the element's angle in its graphical context makes the projection follow the
        ' text's own direction on rotated text, not the screen's X axis.
        Dim RelativeAngle As Single = NewAngle - DirectCast(SelectedTextFromMaxWidthCorner.SourceTextObject, VeltaNoGraphicalElement).GetContextAngle(SelectedTextFromMaxWidthCorner.GraphicalContext, False, False)
        Dim XDelta As Integer = Math.Cos(Math.PI / 180 * RelativeAngle) * NewDistance
        Return XDelta
    End Function

    Private Sub Pan(ByVal CurrentUnadjustedMousePosition As Point, ByVal MousePositionBeforeMove As Point)
        ' Movement is the current position minus the MousePositionBeforeMove field.
        Dim XMovement As Integer = CurrentUnadjustedMousePosition.X - Me.MousePositionBeforeMove.X
        Dim YMovement As Integer = CurrentUnadjustedMousePosition.Y - Me.MousePositionBeforeMove.Y
        Pan(New Point(XMovement, YMovement))
    End Sub

    Private Sub Pan(ByVal MouseDelta As Point)
        Dim XMovement As Integer = MouseDelta.X
        Dim YMovement As Integer = MouseDelta.Y
        ' A zero delta returns early, so the container is not asked to move for nothing. Without a
        ' parent container the pan has no effect.
        If MouseDelta.X = 0 And MouseDelta.Y = 0 Then Exit Sub
        If ParentVeltaNoContainer IsNot Nothing Then
            ParentVeltaNoContainer.ManualMoveDisplay(MouseDelta.X, MouseDelta.Y)
        End If
    End Sub

    ''' <summary>
    ''' Nothing happens unless a view, its editor form and that form's rotate permission are all
    ''' present. Otherwise the selected element's angle becomes the starting angle plus the angle
    ''' swept by the mouse.
    ''' </summary>
    Private Sub ProcessRotateObject(AdjustedMouseLocation As Point)
        If GetView Is Nothing Then Exit Sub
        If GetView.ParentVeltaNoEditorForm Is Nothing Then Exit Sub
        If Not GetView.ParentVeltaNoEditorForm.CheckForRotateEnable Then
            Exit Sub
        End If
        ' Refresh is suspended before the angle is changed. Nothing in this method turns it back
        ' on.
        VeltaNoGlobalStuff.Session.SuspendRefresh = True
        RotateCurrentMousePosition = AdjustedMouseLocation
        AngleDeltaValue = GetAngleBetweenLines()
        ' Only the first selected UI item is rotated, and it must be a VeltaNoGraphicalEditorItem.
        Dim SelectedItem As VeltaNoGraphicalEditorItem = TryCast(GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems(0), VeltaNoGraphicalEditorItem)
        ' Mod keeps the angle under 360 for positive sums. Example: 350 + 20 = 370, and 370 Mod
        ' 360 = 10.
        SelectedItem.SourceVeltaNoGraphicalElement.Angle() = (InitialAngleValue + AngleDeltaValue) Mod 360
    End Sub

    Private Sub ResetPreviousPositions(ByVal AdjustedMouseLocation As Point)
        PreviousMousePosition = AdjustedMouseLocation
        ' VB gives And higher precedence than Or. The scaled click position is therefore reset
        ' either when nothing is being inserted or created, or when the initial construction
        ' points of the object in creation don't yet exist.
        If StretchableLayoutItemBeingInserted Is Nothing And ObjectInCreation Is Nothing Or Not InitialObjectInCreationConstructionPointsCreated Then AdjustedlMouseClickPositionBeforeMove = RootGraphicalEditorItem.GetScaledMousePosition(AdjustedMouseLocation, True)
    End Sub

    ''' <summary>
    ''' Walks up the parent chain and returns the first parent whose type is exactly
    ''' VeltaNoContainer. A subclass does not match. Returns Nothing when no ancestor matches.
    ''' </summary>
    Private Function GetVeltaNoContainer(ByVal ChildObject As Control) As VeltaNoContainer
        Dim FinalResult As VeltaNoContainer = Nothing

        ' ChildObject itself is never tested, only its ancestors. Recursion goes one level per
        ' ancestor until the top-level control, whose Parent is Nothing.
        If ChildObject.Parent IsNot Nothing Then
            If ChildObject.Parent.GetType Is GetType(VeltaNoContainer) Then
                FinalResult = ChildObject.Parent
            Else
                FinalResult = GetVeltaNoContainer(ChildObject.Parent)
            End If

        End If
        Return FinalResult
    End Function

    ''' <summary>
    ''' Builds a normalized rectangle from any two opposite corners. Its location is the smaller X
    ''' and smaller Y, and its size is the absolute difference. Point is a structure, so the Y
    ''' inversion changes only the local copies. Example with Height 500, points (10,100) and
    ''' (50,40): the inverted Y values are 400 and 460, giving X 10, Y 400, width 40 and height 60.
    ''' </summary>
    Private Function GetRectangleFromTwoPoints(Point1 As Point, Point2 As Point, Optional InvertCoordinates As Boolean = True) As Rectangle
        If InvertCoordinates Then
            ' Inversion flips Y against the control height, turning top-down pixel rows into
            ' bottom-up drawing rows.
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
        ' No inversion here: the corners stay in control pixels.
        Dim FinalResult As Rectangle = GetRectangleFromTwoPoints(FirstPoint, SecondPoint, False)
        Dim ScaledLocation As Point = FinalResult.Location
        ' Shifting by the main element's current offset moves the rectangle into the element's
        ' space. Example: an offset of (20,30) moves a rectangle at (10,40) to (30,70). The size
        ' is unchanged.
        ScaledLocation.Offset(MainVeltaNoGraphicalElement.GetCurrentOffset)
        FinalResult.Location = ScaledLocation
        Return FinalResult
    End Function

    ''' <summary>
    ''' Hides the live area and both scroll bars and shows a background image instead. This is
    ''' skipped while a threading process runs. And does not short-circuit, so ThreadingInProcess is
    ''' read even when there is no container.
    ''' </summary>
    Private Sub ShowDisabled()
        If ParentVeltaNoContainer IsNot Nothing And Not VeltaNoThreadingProcess.ThreadingInProcess Then
            ParentVeltaNoContainer.RealArea.Visible = False
            ParentVeltaNoContainer.VerticalScrollBar.Visible = False
            ParentVeltaNoContainer.HorizontalScrollBar.Visible = False
            Dim DefaultVeltaNoWorkObject As VeltaNoWorkObject = Nothing
            If SourceVeltaNoObject IsNot Nothing Then
                DefaultVeltaNoWorkObject = TryCast(SourceVeltaNoObject.RefreshObject, VeltaNoWorkObject)
            End If

            Dim DefaultVeltaNoLayoutInstance As VeltaNoLayoutInstance = TryCast(SourceVeltaNoObject, VeltaNoLayoutInstance)
            ' Select Case True takes the first matching case. An image of the source's own work
            ' object wins over the parent work object of a layout instance's template. When
            ' neither applies, the background is cleared.
            Select Case True
                Case DefaultVeltaNoWorkObject IsNot Nothing
                    ParentVeltaNoContainer.SetBackGroundImage(DefaultVeltaNoWorkObject.WorkObjectImage)
                ' DirectCast throws if InstanceOf is not a VeltaNoWorkObject.
                Case DefaultVeltaNoLayoutInstance IsNot Nothing AndAlso DefaultVeltaNoLayoutInstance.InstanceOf IsNot Nothing AndAlso _
                DirectCast(DefaultVeltaNoLayoutInstance.InstanceOf, VeltaNoWorkObject).ParentWorkObject IsNot Nothing
                    ParentVeltaNoContainer.SetBackGroundImage(DirectCast(DefaultVeltaNoLayoutInstance.InstanceOf, VeltaNoWorkObject).ParentWorkObject.WorkObjectImage)
                Case Else
                    ParentVeltaNoContainer.SetBackGroundImage(Nothing)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Restores the live drawing. Any exception during the switch falls back to ShowDisabled.
    ''' </summary>
    Private Sub ShowEnabled()
        Try
            If MainVeltaNoGraphicalElement IsNot Nothing Then
                ' The main element must be a VeltaNoWorkObject, or DirectCast throws and the catch
                ' shows the disabled state.
                BackColor = DirectCast(MainVeltaNoGraphicalElement, VeltaNoWorkObject).Environment.BackColor
            End If
            ' The area is revealed and zoomed to fit only when it is currently hidden. Calling
            ' this again while visible just refreshes the back color and repaints.
            If ParentVeltaNoContainer IsNot Nothing And Not ParentVeltaNoContainer.RealArea.Visible Then
                ParentVeltaNoContainer.RealArea.Visible = True
                ParentVeltaNoContainer.VerticalScrollBar.Visible = False
                ParentVeltaNoContainer.HorizontalScrollBar.Visible = False
                ParentVeltaNoContainer.ZoomAll(False)
                If SourceVeltaNoDrawingImport IsNot Nothing Then
                    ' With a drawing import, rendering replaces the repaint: Exit Sub inside the
                    ' Try skips the Invalidate below.
                    RenderDrawingImport()
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            ShowDisabled()
        End Try
        ' Runs after normal completion and after the catch alike.
        Invalidate()
    End Sub

    ''' <summary>
    ''' Resizes the control to the main element's extended displayed area. InitialisationOccuring is
    ''' raised around the resize and the optional ZoomAll and lowered afterwards. Without a main
    ''' element or a parent container, nothing changes.
    ''' </summary>
    Private Sub SizeRealArea(Optional ApplyZoomAll As Boolean = False)
        If MainVeltaNoGraphicalElement Is Nothing Then Exit Sub
        If ParentVeltaNoContainer IsNot Nothing Then
            ParentVeltaNoContainer.InitialisationOccuring = True
            Width = MainVeltaNoGraphicalElement.ExtendedDisplayedArea.Width
            Height = MainVeltaNoGraphicalElement.ExtendedDisplayedArea.Height
            ParentVeltaNoContainer.RealArea.Visible = True
            If ApplyZoomAll Then ParentVeltaNoContainer.ZoomAll(False)
            ParentVeltaNoContainer.InitialisationOccuring = False
        End If

    End Sub
    ''' <summary>
    ''' Delegates the geometric test to the root item, then updates the captured construction point.
    ''' A left click on a construction point captures it. Hitting any other item releases the
    ''' capture, unless an object is being created. When nothing is hit, or another mouse action
    ''' hits a construction point, the capture is left as it was.
    ''' </summary>
    Public Function HitTest(MousePosition As Point, MouseAction As MouseActions, _
    Optional ByVal SurfaceTest As Boolean = False) As VeltaNoGraphicalEditorItem
        Dim CurrentResult As VeltaNoGraphicalEditorItem = TryCast(RootGraphicalEditorItem.HitTest(MousePosition, SurfaceTest), VeltaNoGraphicalEditorItem)
        If CurrentResult IsNot Nothing Then
            Dim ConstructionPointatCurrentLocation As VeltaNoConstructionPoint = TryCast(CurrentResult.SourceVeltaNoObject, VeltaNoConstructionPoint)
            If ConstructionPointatCurrentLocation IsNot Nothing Then
                If MouseAction = MouseActions.LeftMouseButtonClick Then
                    VeltaNoConstructionPoint.MouseCapturedConstructionPoint = ConstructionPointatCurrentLocation
                End If
            Else
                If ObjectInCreation Is Nothing Then
                    VeltaNoConstructionPoint.MouseCapturedConstructionPoint = Nothing
                End If
            End If
        End If
        Return CurrentResult

    End Function


    Private Sub DrawSelectedObjects(GraphicaldisplayGraphics As Graphics)
        ' Draws the selection overlay for every selected item in the session that belongs to this
        ' display. Items from library editor views are skipped.
        For Each CurrentItem As IVeltaNoUIItem In VeltaNoGlobalStuff.Session.AllUISelectedItems
            Dim CurrentLibraryEditor As VeltaNoLibraryEditor = TryCast(CurrentItem.GetView, VeltaNoLibraryEditor)
            If CurrentLibraryEditor IsNot Nothing Then Continue For
            Dim CurrentGraphicalItem As VeltaNoGraphicalEditorItem = TryCast(CurrentItem, VeltaNoGraphicalEditorItem)
            If CurrentGraphicalItem IsNot Nothing AndAlso CurrentGraphicalItem.SourceVeltaNoGraphicalElement IsNot Nothing Then
                ' Top-level elements, such as the whole sheet, get no selection outline. Items
                ' owned by other displays are drawn by those displays.
                If CurrentGraphicalItem.SourceVeltaNoGraphicalElement Is CurrentGraphicalItem.SourceVeltaNoGraphicalElement.TopLevelParentGraphicalElement Then Continue For
                If CurrentGraphicalItem.ParentGraphicalDisplay IsNot Me Then Continue For
                ' The item is refreshed before its source object is checked, so the check sees the
                ' refreshed state. This runs while painting: no new repaint is asked for.
                CurrentGraphicalItem.Refresh(False)
                If CurrentGraphicalItem.SourceVeltaNoObject Is Nothing Then Continue For
                CurrentGraphicalItem.DrawSelected(Me, GraphicaldisplayGraphics)
                Continue For
            End If
            ' Selected items that are not graphical editor items are drawn as indirect selections.
            ' One overlay is drawn for each graphical context in which the element appears inside
            ' the main element.
            Dim CurrentElement As VeltaNoGraphicalElement = TryCast(CurrentItem.SourceVeltaNoObject, VeltaNoGraphicalElement)
            Select Case True
                Case CurrentElement IsNot Nothing
                    If CurrentElement.TopLevelParentGraphicalElement Is CurrentElement Then Continue For
                    For Each CurrentGraphicalContext In MainVeltaNoGraphicalElement.GetGraphicalContextForObject(CurrentElement)
                        Dim CurrentIndirectSelection As New VeltaNoIndirectlySelectedGraphicalEditorItem(CurrentElement, Me, CurrentGraphicalContext)
                        CurrentIndirectSelection.DrawIndirectSelection(GraphicaldisplayGraphics, CurrentMousePosition)
                    Next
                Case Else
                    ' For a selected work object, its navigation objects are drawn as indirect
                    ' selections instead.
                    Dim CurrentVeltaNoWorkObject As VeltaNoWorkObject = TryCast(CurrentItem.SourceVeltaNoObject, VeltaNoWorkObject)
                    If CurrentVeltaNoWorkObject IsNot Nothing Then
                        For Each CurrentBaseObject In CurrentVeltaNoWorkObject.NavigationObjects.List
                            ' Every navigation object must be a VeltaNoGraphicalElement, or
                            ' DirectCast throws.
                            Dim CurrentGraphicalElementInNavigationObjects As VeltaNoGraphicalElement = DirectCast(CurrentBaseObject, VeltaNoGraphicalElement)
                            Dim HeaderSource As VeltaNoListHeader = TryCast(CurrentGraphicalElementInNavigationObjects, VeltaNoListHeader)
                            Dim HeaderTerminalStripSource As VeltaNoTerminalStripListHeader = TryCast(CurrentGraphicalElementInNavigationObjects, VeltaNoTerminalStripListHeader)
                            Dim BlockSource As VeltaNoListBlock = TryCast(CurrentGraphicalElementInNavigationObjects, VeltaNoListBlock)
                            Dim DrawIndirectlySelected As Boolean = False
                            ' List blocks and plain list headers are left out. Terminal strip
                            ' headers are tested before plain headers, so they are drawn even if
                            ' they also match the plain header type. Other elements are drawn only
                            ' when they are not top level.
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
                            ' Contexts here come from GraphicalContextsForSubGraphicalElement,
                            ' while the branch above uses GetGraphicalContextForObject.
                            For Each CurrentGraphicalContext In MainVeltaNoGraphicalElement.GraphicalContextsForSubGraphicalElement(CurrentGraphicalElementInNavigationObjects)
                                Dim CurrentIndirectSelection As New VeltaNoIndirectlySelectedGraphicalEditorItem(CurrentGraphicalElementInNavigationObjects, Me, CurrentGraphicalContext)
                                CurrentIndirectSelection.DrawIndirectSelection(GraphicaldisplayGraphics, CurrentMousePosition)
                            Next
                        Next
                    End If
            End Select

        Next

    End Sub

    ''' <summary>
    ''' Highlights the active UI's navigation objects. Only elements whose top-level parent is this
    ''' display's root element are drawn.
    ''' </summary>
    Private Sub DrawNavigationObject(GraphicaldisplayGraphics As Graphics)
        If VeltaNoGlobalStuff.Session.ActiveUI.SourceNavigationObject Is Nothing Then Exit Sub
        For Each CurrentBaseObject In VeltaNoGlobalStuff.Session.ActiveUI.SourceNavigationObject.NavigationObjects.List
            ' Each navigation object must be a VeltaNoGraphicalElement, or DirectCast throws.
            Dim CurrentGraphicalElementInNavigationObjects As VeltaNoGraphicalElement = DirectCast(CurrentBaseObject, VeltaNoGraphicalElement)
            If Not CurrentGraphicalElementInNavigationObjects.TopLevelParentGraphicalElement Is RootGraphicalEditorItem.SourceVeltaNoGraphicalElement Then Continue For
            For Each CurrentGraphicalContext In MainVeltaNoGraphicalElement.GetGraphicalContextForObject(CurrentGraphicalElementInNavigationObjects)
                Dim CurrentIndirectSelection As New VeltaNoIndirectlySelectedGraphicalEditorItem(CurrentGraphicalElementInNavigationObjects, Me, CurrentGraphicalContext)
                CurrentIndirectSelection.DrawIndirectSelection(GraphicaldisplayGraphics, CurrentMousePosition)
            Next
        Next

    End Sub

    ''' <summary>
    ''' The session applies the transform to the Graphics. CoordinatesInverted records that the flip
    ''' is now in effect.
    ''' </summary>
    Public Sub InvertGraphicsCoordinates(GraphicalDisplayGraphics As Graphics)
        VeltaNoGlobalStuff.Session.InvertGraphicsCoordinates(GraphicalDisplayGraphics, SourceVeltaNoGraphicalElement)
        CoordinatesInverted = True
    End Sub

    ''' <summary>
    ''' Draws the hover highlight for anything except construction points. The two mouse-over
    ''' methods split hovered items by that one type test, so each item is drawn by at most one of
    ''' them. Both draw nothing while a stretchable layout item is being inserted, or when the
    ''' hovered object has no RefreshObject.
    ''' </summary>
    Private Sub DrawMouseOverObject(GraphicaldisplayGraphics As Graphics)
        If MouseOverItem Is Nothing Then Exit Sub
        If MouseOverItem.SourceVeltaNoObject Is Nothing Then Exit Sub
        If TypeOf MouseOverItem.SourceVeltaNoObject Is VeltaNoConstructionPoint Then Exit Sub
        If StretchableLayoutItemBeingInserted IsNot Nothing Then Exit Sub
        If MouseOverItem.SourceVeltaNoObject.RefreshObject Is Nothing Then Exit Sub
        MouseOverItem.DrawMouseOver(GraphicaldisplayGraphics)
    End Sub

    ''' <summary>
    ''' Counterpart of DrawMouseOverObject for construction points only, so callers can paint point
    ''' highlights in a separate layer.
    ''' </summary>
    Private Sub DrawMouseOverConstructionPoint(GraphicaldisplayGraphics As Graphics)
        If MouseOverItem Is Nothing Then Exit Sub
        If MouseOverItem.SourceVeltaNoObject Is Nothing Then Exit Sub
        If Not TypeOf MouseOverItem.SourceVeltaNoObject Is VeltaNoConstructionPoint Then
            Exit Sub
        End If
        If StretchableLayoutItemBeingInserted IsNot Nothing Then Exit Sub
        If MouseOverItem.SourceVeltaNoObject.RefreshObject Is Nothing Then Exit Sub
        MouseOverItem.DrawMouseOver(GraphicaldisplayGraphics)
    End Sub

    ''' <summary>
    ''' Flips a rectangle vertically within the control. The height is subtracted too, so the same
    ''' edge stays on top. Example with Height 500: Y 100 and height 50 become Y 350.
    ''' </summary>
    Private Function GetInvertCoordinatesArea(SourceArea As Rectangle) As Rectangle
        Dim FinalResult As New Rectangle(SourceArea.Location, SourceArea.Size)
        FinalResult.Y = Me.Height - FinalResult.Y - FinalResult.Height
        Return FinalResult
    End Function

    ''' <summary>
    ''' Computes the drag offset from the scaled click position and derives the construction point
    ''' offset from it. The global MouseDelta is only a working value: it is set here and cleared at
    ''' the end or on any exception. In a zoom window, the global is left untouched.
    ''' </summary>
    Private Sub SetMouseDelta(RelativeMousePosition As Point)
        Try
            If ZoomWindowEnabled Then Exit Sub
            Dim MouseDeltaValue As New Point(RelativeMousePosition.X - AdjustedlMouseClickPositionBeforeMove.X, _
                         RelativeMousePosition.Y - AdjustedlMouseClickPositionBeforeMove.Y)
            VeltaNoGlobalStuff.MouseDelta = MouseDeltaValue
            ' With nothing hovered, created or inserted there is nothing to move. This exit, and
            ' the one two lines below, leave the global MouseDelta set.
            If MouseOverItem Is Nothing And ObjectInCreation Is Nothing And StretchableLayoutItemBeingInserted Is Nothing Then Exit Sub
            ' While not creating or inserting, the hovered item decides the capture: it becomes
            ' Nothing if the item is not a construction point. The exit above guarantees
            ' MouseOverItem is not Nothing here.
            If ObjectInCreation Is Nothing And StretchableLayoutItemBeingInserted Is Nothing Then VeltaNoConstructionPoint.MouseCapturedConstructionPoint = TryCast(MouseOverItem.SourceVeltaNoObject, VeltaNoConstructionPoint)
            If VeltaNoConstructionPoint.MouseCapturedConstructionPoint Is Nothing Then Exit Sub
            ' Points inside a stretchable layout get a delta filtered by the layout's orientation,
            ' using the hovered item's graphical context. If the hovered item is not a graphical
            ' editor item, the previous ConstructionPointMouseDelta is kept.
            If Not VeltaNoConstructionPoint.MouseCapturedConstructionPoint.ParentStretchableLayoutInstance Is Nothing Then
                Dim MouseOverGraphicalEditorItem As VeltaNoGraphicalEditorItem = TryCast(MouseOverItem, VeltaNoGraphicalEditorItem)
                If MouseOverGraphicalEditorItem IsNot Nothing Then
                    Dim CurrentDictionary As New VeltaNoDictionary(MouseOverGraphicalEditorItem.GraphicalContext)
                    VeltaNoConstructionPoint.ConstructionPointMouseDelta = VeltaNoConstructionPoint.MouseCapturedConstructionPoint.ParentStretchableLayoutInstance.FilterDeltaAcordingToOrientation(VeltaNoGlobalStuff.MouseDelta, CurrentDictionary)
                End If
            Else
                VeltaNoConstructionPoint.ConstructionPointMouseDelta = VeltaNoGlobalStuff.MouseDelta
            End If
            ' These cases override the delta chosen above. Creation rescales the display's own
            ' MouseDelta by the parent element's ratio. Insertion passes the delta through
            ' GetOrthogonalPoint unless Shift is held.
            Select Case True
                Case ObjectInCreation IsNot Nothing
                    VeltaNoConstructionPoint.ConstructionPointMouseDelta = RootGraphicalEditorItem.ResetDeltaAccordingToRatio(DirectCast(VeltaNoConstructionPoint.MouseCapturedConstructionPoint, VeltaNoGraphicalElement).ParentGraphicalElement.Ratio, Me.MouseDelta)
                Case StretchableLayoutItemBeingInserted IsNot Nothing
                    If Not My.Computer.Keyboard.ShiftKeyDown Then
                        VeltaNoConstructionPoint.ConstructionPointMouseDelta = GetOrthogonalPoint(New Point(0, 0), VeltaNoGlobalStuff.MouseDelta)
                    End If
            End Select
            VeltaNoGlobalStuff.MouseDelta = Nothing
        Catch ex As Exception
            ' Clearing in the catch ensures a failed calculation leaves no stale offset for other
            ' code to read.
            VeltaNoGlobalStuff.MouseDelta = Nothing
        End Try
    End Sub

#End Region


End Class
