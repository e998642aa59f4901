' Tracks and draws the mouse cross, converts raw mouse points into snapped or constrained drawing
' positions, and starts the creation of drawing objects, blocks, title blocks, sub-schematics and
' rotations for this display. GetAdjustedMouseLocation takes one of two paths. During connection
' insertion it goes through AdjustAccordingToMultiPhase, which uses GetOrthogonalPointV2 or
' GetNextMultiphasePoint and the semi-orthogonal helpers. Otherwise it snaps to the grid or to
' snap axes chosen by GetRelevantGraphicalContextForAdjustedMousePosition. Creation methods
' register a user function call with the session, then either create at once when the class needs
' zero points, or wait for one click that ProcessFunctionAfterRequiredClicks later consumes from
' UserClicks.
Imports ElviNo
Imports System.Drawing.Drawing2D
Imports WW.Cad.Model.Entities
Imports System.Runtime.InteropServices
Imports WW.Cad.Drawing
Imports WW.Actions

Partial Public Class VeltaNoGraphicalDisplay
    Inherits System.Windows.Forms.PictureBox
    Implements VeltaNoInterfaces.IVeltaNoScrollableControl
    Implements VeltaNoInterfaces.IVeltaNoGraphicalDisplay

#Region " Constructors"
#End Region

#Region "Interfaces"

#End Region

#Region "Variables "

#End Region

#Region "Properties"
#End Region

#Region "private Methods"

    ''' <summary>
    ''' Returns True when any selected UI item drawn by this display has GraphicalObject as its
    ''' source. It also returns True as soon as any selected item belongs to the view's tree view,
    ''' whatever GraphicalObject is. An empty selection gives False.
    ''' </summary>
    Private Function IsGraphicalObjectSelected(ByVal GraphicalObject As ElviNo.VeltaNoGraphicalElement) As Boolean

        For Each element As VeltaNoInterfaces.IVeltaNoUIItem In Me.GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList

            If element.GraphicsOwnerControl Is Me Then
                If GraphicalObject Is element.SourceVeltaNoObject Then
                    Return True
                End If
            Else
                ' Items owned by the tree view count as a match for every object, so a tree
                ' selection marks all objects as selected here.
                If element.GraphicsOwnerControl Is Me.GetView.TreeView Then
                    Return True
                End If
            End If
        Next

        Return False

    End Function
    ''' <summary>
    ''' Draws either a full-size cross or a small cross at the mouse, using the control's
    ''' CursorCrossPen, which is left to the control. Only the temporary path is disposed here.
    ''' </summary>
    Private Sub DrawCrossCursor(ByVal GraphicalDisplayGraphics As Graphics, ByVal MousePosition As Point)

        Dim MousePositionInVirtualCoordinates As Point
        Dim TemporaryGraphicalObject As VeltaNoDictionary = Nothing

        ' Y is mirrored against the control height: with Height 400 and a mouse Y of 100, the
        ' cross is drawn at Y 300.
        MousePositionInVirtualCoordinates = New Point(MousePosition.X, Me.Height - MousePosition.Y)

        Dim MyLibraryPath As System.Drawing.Drawing2D.GraphicsPath
        GraphicalDisplayGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
        MyLibraryPath = New GraphicsPath()

        ' The large cross spans the whole width and height of the control; the small one reaches 5
        ' pixels each side of the point, 10 pixels per line.
        Select Case Me.GetView.ParentVeltaNoForm.DisplayLargeCursorCross

            Case True

                Dim HorizontalLineP1 As New Point(0, MousePositionInVirtualCoordinates.Y)
                Dim HorizontalLineP2 As New Point(Me.Width, MousePositionInVirtualCoordinates.Y)
                MyLibraryPath.AddLine(HorizontalLineP1, HorizontalLineP2)

                ' StartFigure begins a new subpath, so DrawPath does not join the end of the
                ' horizontal line to the start of the vertical one.
                MyLibraryPath.StartFigure()

                Dim VerticalLineP1 As New Point(MousePositionInVirtualCoordinates.X, 0)
                Dim VerticalLineP2 As New Point(MousePositionInVirtualCoordinates.X, Me.Height)
                MyLibraryPath.AddLine(VerticalLineP1, VerticalLineP2)

            Case False

                Dim HorizontalLineP1 As New Point(MousePositionInVirtualCoordinates.X - 5, MousePositionInVirtualCoordinates.Y)
                Dim HorizontalLineP2 As New Point(MousePositionInVirtualCoordinates.X + 5, MousePositionInVirtualCoordinates.Y)
                MyLibraryPath.AddLine(HorizontalLineP1, HorizontalLineP2)

                MyLibraryPath.StartFigure()

                Dim VerticalLineP1 As New Point(MousePositionInVirtualCoordinates.X, MousePositionInVirtualCoordinates.Y - 5)
                Dim VerticalLineP2 As New Point(MousePositionInVirtualCoordinates.X, MousePositionInVirtualCoordinates.Y + 5)
                MyLibraryPath.AddLine(VerticalLineP1, VerticalLineP2)

        End Select

        GraphicalDisplayGraphics.DrawPath(Me.CursorCrossPen, MyLibraryPath)

        MyLibraryPath.Dispose()

    End Sub
    ''' <summary>
    ''' The reference cross is drawn only when the main element is a VeltaNoGraphicalObject and is
    ''' also a block or a grouping. Any other element type draws nothing.
    ''' </summary>
    Private Sub DrawLayoutReferenceCrossIfRequired(ByVal GraphicalDisplayGraphics As Graphics)

        Dim blk As VeltaNoGraphicalBlock = TryCast(Me.MainVeltaNoGraphicalElement, VeltaNoGraphicalBlock)
        Dim GraphicalObjectStructure As VeltaNoGraphicalObject = TryCast(MainVeltaNoGraphicalElement, VeltaNoGraphicalObject)

        If GraphicalObjectStructure Is Nothing = False Then

            Dim grouping As VeltaNoGraphicalGrouping = TryCast(MainVeltaNoGraphicalElement, VeltaNoGraphicalGrouping)

            If blk Is Nothing = False OrElse grouping Is Nothing = False Then

                ' The last argument is the root item's current offset at the present zoom, so the
                ' cross is placed relative to the displayed root element.
                GraphicalObjectStructure.DrawReferenceCross(Me.MainVeltaNoGraphicalElement, GraphicalDisplayGraphics, Me.ZoomRatio, False, Me.BackColor, Me.OffSet, True, False, 0, 1.0F, Me.RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.GetCurrentOffset(ZoomRatio, Nothing))

            End If

        End If

    End Sub
    ''' <summary>
    ''' Repaints a 40 by 40 square centred on the previous mouse position and another on the current
    ''' one, so the old small cross is erased and the new one painted without redrawing the whole
    ''' control. A previous position of (100, 50) gives the square (80, 30, 40, 40). False keeps
    ''' child controls out of the invalidation.
    ''' </summary>
    Private Sub InvalidateCross()
        Dim ReDrawRectangle As Rectangle
        ReDrawRectangle = New Rectangle
        ReDrawRectangle.X = Me.PreviousMousePosition.X - 20
        ReDrawRectangle.Y = Me.PreviousMousePosition.Y - 20
        ReDrawRectangle.Width = 40
        ReDrawRectangle.Height = 40

        MyBase.Invalidate(ReDrawRectangle, False)

        ReDrawRectangle = New Rectangle
        ReDrawRectangle.X = Me.CurrentMousePosition.X - 20
        ReDrawRectangle.Y = Me.CurrentMousePosition.Y - 20
        ReDrawRectangle.Width = 40
        ReDrawRectangle.Height = 40

        MyBase.Invalidate(ReDrawRectangle, False)
    End Sub
    ''' <summary>
    ''' Turns a raw mouse point into the point used for drawing. Any exception yields Nothing, which
    ''' for a Point is (0, 0).
    ''' </summary>
    Private Function GetAdjustedMouseLocation(ByVal UnscaledAndUnadjustedMousePosition As Point) As Point
        Try
            Dim ScaledMousePosition As Point = UnscaledAndUnadjustedMousePosition

            Select Case Me.ConnectionInsertionPending

                ' Connection insertion scales the point, applies the multiphase or orthogonal
                ' rule, then converts it back to display coordinates. It ignores the grid setting
                ' and the pending-mode constraint further down.
                Case True
                    ScaledMousePosition = AdjustAccordingToMultiPhase(Me.RootGraphicalEditorItem.GetScaledMousePosition(UnscaledAndUnadjustedMousePosition, True))

                    ScaledMousePosition = RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(ScaledMousePosition, True)

                Case Else

                    ' The context decides which objects' snap axes or grid references apply; it
                    ' may be Nothing.
                    Dim TemporaryGraphicalObject As VeltaNoDictionary = Me.GetRelevantGraphicalContextForAdjustedMousePosition

                    Select Case Me.GetView.ParentVeltaNoUI.ShowGrid

                        Case True

                            ' The grid result has its Y mirrored against the control height,
                            ' matching the flip used by DrawCrossCursor.
                            ScaledMousePosition = RootGraphicalEditorItem.GetPointSnappedToGrid(ScaledMousePosition, Me.ZoomRatio, TemporaryGraphicalObject)

                            ScaledMousePosition = New Point(ScaledMousePosition.X, Me.Height - ScaledMousePosition.Y)

                        Case False

                            ScaledMousePosition = Me.RootGraphicalEditorItem.GetScaledMousePosition(ScaledMousePosition, False)

                            ' GetPointToAxis writes its result into the last argument, which is
                            ' the same variable passed as the input point, so the snapped point
                            ' replaces the scaled one in place.
                            Me.RootGraphicalEditorItem.SourceVeltaNoGraphicalElement.SnapAxisCollector.GetPointToAxis(ScaledMousePosition, TemporaryGraphicalObject, Me.ScaledAndUnadjustedMouseDelta, ScaledMousePosition)

                            ScaledMousePosition = RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(ScaledMousePosition, True)

                    End Select

                    ' Or on Booleans evaluates every flag; any one pending mode forces the point
                    ' onto a horizontal or vertical line through the first recorded click.
                    Select Case Me.ConnectionNumbersOnAxisPending Or Me.SymbolsOnAxisPending Or Me.InsertingCableIndicators Or Me.AlignObjectsPending

                        Case True

                            ' With no click recorded yet there is no base point, so the snapped
                            ' position is returned unconstrained.
                            If Me.UserClicks.Count > 0 Then
                                ScaledMousePosition = GetOrthogonalPoint(RootGraphicalEditorItem.GetPositionRelativeToGraphicalDisplay(Me.UserClicks(0), True), ScaledMousePosition)
                            End If

                    End Select

            End Select

            Return ScaledMousePosition

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Chooses the objects whose geometry drives snapping for the current mouse move. It returns
    ''' Nothing when there is no view or form, when this view is the form's main view, or on any
    ''' exception.
    ''' </summary>
    Public Function GetRelevantGraphicalContextForAdjustedMousePosition() As VeltaNoDictionary

        Try

            Dim UI As VeltaNoView = Me.GetView

            If UI Is Nothing Then Return Nothing

            Dim MyForm As VeltaNoEditorForm = UI.ParentVeltaNoEditorForm

            If MyForm Is Nothing Then Return Nothing

            Dim FirstGraphicalEditorItem As VeltaNoGraphicalEditorItem = Nothing

            ' When the flag is set, the first selected item is read without a count check. If that
            ' item is not a graphical editor item, or has no source element, the method stops with
            ' Nothing.
            If MyForm.AreSelectedObjectsGraphicalEditorItems = True Then
                FirstGraphicalEditorItem = TryCast(MyForm.SelectedVeltaNoUIItems.InnerList(0), VeltaNoGraphicalEditorItem)

                If FirstGraphicalEditorItem Is Nothing OrElse FirstGraphicalEditorItem.SourceVeltaNoGraphicalElement Is Nothing Then Return Nothing

            End If

            Dim ActiveSnapAxis As List(Of VeltaNoSnapAxis) = Nothing

            If FirstGraphicalEditorItem Is Nothing = False Then ActiveSnapAxis = FirstGraphicalEditorItem.SourceVeltaNoGraphicalElement.OwnedSnapAxis(FirstGraphicalEditorItem.GraphicalContext)

            ' Select Case True takes only the first case whose condition holds, in this order:
            ' paste, main view, active snap axes, pending layout.
            Select Case True

                ' While pasting, the first copied source object becomes the only context entry. If
                ' the clipboard holds no graphical objects, this case still matches, so the later
                ' cases are skipped and Nothing is returned.
                Case Me.PasteInitialised
                    If VeltaNoGlobalStuff.Session.ClipBoard.AreCopiedObjectsGraphicalObjects Then

                        Dim NewContext As New VeltaNoDictionary
                        NewContext.Add(VeltaNoGlobalStuff.Session.ClipBoard.CopiedObjets.CopiedSourceObjects(0), "")

                        Return NewContext

                    End If

                Case Me.GetView Is MyForm.MainView

                    Return Nothing

                ' This case needs a selected item that owns at least one snap axis and a mouse
                ' delta that is not empty. It returns that item's own graphical context.
                Case FirstGraphicalEditorItem Is Nothing = False AndAlso ActiveSnapAxis Is Nothing = False AndAlso ActiveSnapAxis.Count > 0 AndAlso Me.ScaledAndUnadjustedMouseDelta.IsEmpty = False

                    Dim NewContext As New VeltaNoDictionary

                    NewContext.Add(FirstGraphicalEditorItem.SourceLayoutInstance, "")

                    Return FirstGraphicalEditorItem.GraphicalContext

                ' A pending layout is the only context entry, so snapping follows that layout.
                Case Me.LayoutPending = True

                    Dim NewDictionary As New VeltaNoDictionary
                    NewDictionary.Add(Me.PendingLayout, "")

                    Return NewDictionary

            End Select

            Return Nothing

        Catch ex As Exception

        End Try

        Return Nothing

    End Function
    ''' <summary>
    ''' Returns the vector from the mouse to the item's position in its context. An item at (50, 80)
    ''' and a mouse at (30, 20) give (20, 60).
    ''' </summary>
    Private Function GetMousePositionOffSet(ByVal SelectedGraphicalItem As VeltaNoGraphicalEditorItem, ByVal ScaledMousePosition As Point) As Point
        Dim ScaledItemLocation As Point = SelectedGraphicalItem.SourceVeltaNoGraphicalElement.GetContextPosition(SelectedGraphicalItem.GraphicalContext, False, 0)
        Return New Point(ScaledItemLocation.X - ScaledMousePosition.X, ScaledItemLocation.Y - ScaledMousePosition.Y)
    End Function

    ''' <summary>
    ''' Applies the multiphase rules to a scaled mouse point during connection insertion. The point
    ''' is returned unchanged when no insertion point exists yet. It is also unchanged when there is
    ''' no multiphase ribbon item or no selection. The same holds when the first selected item is
    ''' not a thumbnail viewer item or it has no connection.
    ''' </summary>
    Private Function AdjustAccordingToMultiPhase(ByVal SnappedOnGridMouseLocation As Point) As Point

        If Me.ConnectionInsertionPoints.Count = 0 Then Return SnappedOnGridMouseLocation

        Dim MultiPhaseItem As VeltaNoRibbonItem = Me.GetView.ParentVeltaNoEditorForm.MainEditorContainer.LibraryEditor.MultiPhaseItem

        If MultiPhaseItem Is Nothing Then Return SnappedOnGridMouseLocation

        If Me.GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count = 0 Then Return SnappedOnGridMouseLocation


        Dim ThumbnailViewerItem As VeltaNoThumbnailViewerItem = TryCast(Me.GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems(0), VeltaNoThumbnailViewerItem)

        If ThumbnailViewerItem Is Nothing Then Return SnappedOnGridMouseLocation

        Dim ThumbnailConnection As VeltaNoConnection = ThumbnailViewerItem.ThumbnailConnectionObject

        If ThumbnailConnection Is Nothing Then Return SnappedOnGridMouseLocation

        Dim AdjustedMousePosition As Point = SnappedOnGridMouseLocation

        Select Case MultiPhaseItem.FunctionCall
            ' For a one-phase connection, holding Shift passes Off in both branches, so the point
            ' comes back unchanged. Without Shift, the connection's own orthogonal mode applies,
            ' measured from the first insertion point.
            Case "OnePhaseConnection"

                Select Case My.Computer.Keyboard.ShiftKeyDown
                    Case True
                        Select Case ThumbnailConnection.Orthogonal
                            Case VeltaNoGraphicalObject.OrthogonalModes.Off
                                AdjustedMousePosition = GetOrthogonalPointV2(Me.ConnectionInsertionPoints(0), SnappedOnGridMouseLocation, ThumbnailConnection.Orthogonal)
                            Case Else
                                AdjustedMousePosition = GetOrthogonalPointV2(Me.ConnectionInsertionPoints(0), SnappedOnGridMouseLocation, VeltaNoGraphicalObject.OrthogonalModes.Off)
                        End Select
                    Case Else
                        Select Case ThumbnailConnection.Orthogonal
                            Case VeltaNoGraphicalObject.OrthogonalModes.Off
                                AdjustedMousePosition = GetOrthogonalPointV2(Me.ConnectionInsertionPoints(0), SnappedOnGridMouseLocation, VeltaNoGraphicalObject.OrthogonalModes.Off)
                            Case Else
                                AdjustedMousePosition = GetOrthogonalPointV2(Me.ConnectionInsertionPoints(0), SnappedOnGridMouseLocation, ThumbnailConnection.Orthogonal)
                        End Select
                End Select

            Case Else
                ' Any other function call follows the multiphase sequence, which depends on how
                ' many points are already placed.
                AdjustedMousePosition = GetNextMultiphasePoint(SnappedOnGridMouseLocation)

        End Select

        Return AdjustedMousePosition

    End Function
    ''' <summary>
    ''' Returns the next multiphase point.
    ''' </summary>
    ''' <param name="SnappedOnGridMouseLocation">The snapped on grid mouse location.</param>
    Private Function GetNextMultiphasePoint(ByVal SnappedOnGridMouseLocation As Point) As Point

        ' One placed point gives a semi-orthogonal step from it, and two give a horizontal or
        ' vertical point through the first point. Three give a semi-orthogonal step from the third
        ' point, adjusted for the fourth. Zero returns the mouse point. Four or more fall to
        ' Nothing, which is (0, 0).
        Select Case ConnectionInsertionPoints.Count
            Case 0
                Return SnappedOnGridMouseLocation
            Case 1
                Return GetMultiPhaseSemiOrthogonalPoint(SnappedOnGridMouseLocation)
            Case 2
                Return GetOrthogonalPoint(Me.ConnectionInsertionPoints(0), SnappedOnGridMouseLocation)
            Case 3
                Return GetMultiPhaseSemiOrthogonalPoint(SnappedOnGridMouseLocation)
        End Select

        Return Nothing

    End Function
    ''' <summary>
    ''' Moves exactly one grid step from the last placed point, in whichever of eight 45-degree
    ''' directions lies closest to the mouse. The reference is point 0 when one point exists, and
    ''' point 2 otherwise.
    ''' </summary>
    Private Function GetMultiPhaseSemiOrthogonalPoint(ByVal SnappedOnGridMouseLocation As Point) As Point

        Dim GridStep As Integer = Me.MainVeltaNoGraphicalElement.Environment(True).GridStep

        Dim RefPoint As Point

        'last connection point
        If Me.ConnectionInsertionPoints.Count = 1 Then
            RefPoint = Me.ConnectionInsertionPoints(0)
        Else
            RefPoint = Me.ConnectionInsertionPoints(2)
        End If

        ' A point one grid step to the right of the reference defines the zero-angle direction
        ' that GetAngleBetweenLines measures from.
        Dim SemiOrthogonalPoint As Point = RefPoint
        SemiOrthogonalPoint.X += GridStep

        Dim Angle As Single = VeltaNoGraphicalObject.GetAngleBetweenLines(SemiOrthogonalPoint, RefPoint, SnappedOnGridMouseLocation, False)

        Dim AdjustedSemiOrthogonalPoint As Point = Nothing

        ' Each sector is 45 degrees wide and centred on a multiple of 45. With GridStep 10, a
        ' reference of (100, 100) and an angle of 30, the result is (110, 110). Angles below zero
        ' fall into the first case.
        Select Case True
            Case Angle >= 337.5 Or Angle < 22.5
                AdjustedSemiOrthogonalPoint.X = RefPoint.X + GridStep
                AdjustedSemiOrthogonalPoint.Y = RefPoint.Y
            Case Angle >= 22.5 And Angle < 67.5
                AdjustedSemiOrthogonalPoint.X = RefPoint.X + GridStep
                AdjustedSemiOrthogonalPoint.Y = RefPoint.Y + GridStep
            Case Angle >= 67.5 And Angle < 112.5
                AdjustedSemiOrthogonalPoint.X = RefPoint.X
                AdjustedSemiOrthogonalPoint.Y = RefPoint.Y + GridStep
            Case Angle >= 112.5 And Angle < 157.5
                AdjustedSemiOrthogonalPoint.X = RefPoint.X - GridStep
                AdjustedSemiOrthogonalPoint.Y = RefPoint.Y + GridStep
            Case Angle >= 157.5 And Angle < 202.5
                AdjustedSemiOrthogonalPoint.X = RefPoint.X - GridStep
                AdjustedSemiOrthogonalPoint.Y = RefPoint.Y
            Case Angle >= 202.5 And Angle < 247.5
                AdjustedSemiOrthogonalPoint.X = RefPoint.X - GridStep
                AdjustedSemiOrthogonalPoint.Y = RefPoint.Y - GridStep
            Case Angle >= 247.5 And Angle < 292.5
                AdjustedSemiOrthogonalPoint.X = RefPoint.X
                AdjustedSemiOrthogonalPoint.Y = RefPoint.Y - GridStep
            Case Angle >= 292.5 And Angle < 337.5
                AdjustedSemiOrthogonalPoint.X = RefPoint.X + GridStep
                AdjustedSemiOrthogonalPoint.Y = RefPoint.Y - GridStep
        End Select

        ' With three points placed, this candidate is the fourth point, so it goes through
        ' AdjustFourthMultiPhasePoint.
        If Me.ConnectionInsertionPoints.Count = 3 Then

            AdjustedSemiOrthogonalPoint = AdjustFourthMultiPhasePoint(AdjustedSemiOrthogonalPoint)

        End If

        Return AdjustedSemiOrthogonalPoint
    End Function
    ''' <summary>
    ''' Keeps the fourth point heading the same way as the step from point 0 to point 1. Only the X
    ''' part of PreviousSegment is tested; it is zero when point 2 shares point 0's X.
    ''' </summary>
    Private Function AdjustFourthMultiPhasePoint(ByVal CurrentSemiOrthogonalPoint As Point) As Point
        Dim PreviousSegment As New Point(Me.ConnectionInsertionPoints(0).X - Me.ConnectionInsertionPoints(2).X, Me.ConnectionInsertionPoints(2).Y - Me.ConnectionInsertionPoints(1).Y)
        Dim AdjustedPoint As Point = CurrentSemiOrthogonalPoint

        Select Case PreviousSegment.X = 0

            Case True

                Dim PreviousYDelta As Integer = Me.ConnectionInsertionPoints(1).X - Me.ConnectionInsertionPoints(0).X
                Dim CurrentXDelta As Integer = CurrentSemiOrthogonalPoint.X - Me.ConnectionInsertionPoints(2).X

                ' The / operator is floating-point division in VB, so a zero previous delta gives
                ' infinity or NaN here instead of an exception. Example: point 0 is (0, 0), point
                ' 1 is (10, 0) and point 2 is (0, 20). A candidate at (-10, 30) has a ratio of -1,
                ' so its X is mirrored to 10. A delta of zero is instead pushed by the previous
                ' delta.
                If CurrentXDelta / PreviousYDelta < 0 Then AdjustedPoint.X -= 2 * CurrentXDelta
                If CurrentXDelta = 0 Then AdjustedPoint.X += PreviousYDelta

            Case False

                ' Same rule on the Y axis: an opposite-signed Y step is mirrored about point 2's
                ' Y, and a zero Y step is shifted by point 1's Y offset from point 0.
                Dim PreviousYDelta As Integer = Me.ConnectionInsertionPoints(1).Y - Me.ConnectionInsertionPoints(0).Y
                Dim CurrentYDelta As Integer = CurrentSemiOrthogonalPoint.Y - Me.ConnectionInsertionPoints(2).Y

                If CurrentYDelta / PreviousYDelta < 0 Then AdjustedPoint.Y -= 2 * CurrentYDelta
                If CurrentYDelta = 0 Then AdjustedPoint.Y += PreviousYDelta

        End Select

        Return AdjustedPoint

    End Function
    ''' <summary>
    ''' Projects the mouse onto the vertical or horizontal line through BasePosition, whichever the
    ''' mouse is nearer to. Ties go vertical. A base of (0, 0) and a mouse at (3, 8) give (0, 8).
    ''' </summary>
    Private Function GetOrthogonalPoint(ByVal BasePosition As Point, ByVal AdjustedMousePosition As Point) As Point

        Dim XDifference As Integer = Math.Abs(BasePosition.X - AdjustedMousePosition.X)
        Dim YDifference As Integer = Math.Abs(BasePosition.Y - AdjustedMousePosition.Y)

        Dim AdjustedLocation As Point = Nothing

        Select Case True
            Case XDifference <= YDifference

                AdjustedLocation.X = BasePosition.X
                AdjustedLocation.Y = AdjustedMousePosition.Y

            Case Else
                AdjustedLocation.Y = BasePosition.Y
                AdjustedLocation.X = AdjustedMousePosition.X

        End Select

        Return AdjustedLocation

    End Function

    ''' <summary>
    ''' Gets the orthogonal point v2 according to the orthogonal mode.
    ''' </summary>
    ''' <param name="BasePosition">The base position.</param>
    ''' <param name="AdjustedMousePosition">The adjusted mouse position.</param>
    ''' <param name="OrthogonalMode">The current orthogonal mode.</param>
    Private Function GetOrthogonalPointV2(ByVal BasePosition As Point, ByVal AdjustedMousePosition As Point, ByVal OrthogonalMode As VeltaNoGraphicalObject.OrthogonalModes) As Point
        ' Nothing for a Point is (0, 0); both branches below set X and Y before it is returned.
        Dim AdjustedLocation As Point = Nothing

        If OrthogonalMode = VeltaNoGraphicalObject.OrthogonalModes.Off Then Return AdjustedMousePosition

        Dim RoundModes As Boolean = False

        ' In rounded mode, a mouse that is far enough off the axis is pulled onto the 45-degree
        ' diagonal instead of the horizontal or vertical line.
        If OrthogonalMode = VeltaNoGraphicalObject.OrthogonalModes.RoundedOrthogonal Then RoundModes = True

        Dim XDelta As Integer = AdjustedMousePosition.X - BasePosition.X
        Dim yDelta As Integer = AdjustedMousePosition.Y - BasePosition.Y
        Dim XDifference As Integer = Math.Abs(XDelta)
        Dim YDifference As Integer = Math.Abs(yDelta)

        Select Case True
            Case XDifference <= YDifference

                AdjustedLocation.X = BasePosition.X
                ' The test only passes when XDifference is above zero, so XDelta / XDifference
                ' never divides by zero and CInt gives +1 or -1. A base of (0, 0) and a mouse at
                ' (7, 10) give (10, 10), since 7 is more than half of 10. A mouse at (3, 10) stays
                ' at (0, 10).
                If RoundModes = True AndAlso XDifference > YDifference / 2 Then AdjustedLocation.X += CInt(XDelta / XDifference) * YDifference

                AdjustedLocation.Y = AdjustedMousePosition.Y

            Case Else
                AdjustedLocation.Y = BasePosition.Y
                ' Mirror of the rule above for mostly horizontal movement: a base of (0, 0) and a
                ' mouse at (10, 6) give (10, 6), since 6 is above 5. A mouse at (10, 4) gives (10,
                ' 0).
                If RoundModes = True AndAlso YDifference > XDifference / 2 Then AdjustedLocation.Y += CInt(yDelta / YDifference) * XDifference
                AdjustedLocation.X = AdjustedMousePosition.X

        End Select

        Return AdjustedLocation

    End Function
#End Region

#Region "protected Methods"

#End Region

#Region "Public Methods"

#Region "MultiPhase Connection Insertion Management"

#End Region

#Region "Object Creation Management"
    ''' <summary>
    ''' Any previous object in creation is cleared first, even when the new ribbon item is disabled,
    ''' so a disabled item still cancels what was under way. Only then is the creation reset to the
    ''' new item.
    ''' </summary>
    Public Sub AddDrawingObject(ByVal RibbonItem As VeltaNoRibbonItem)

        ResetObjectInCreation(Nothing)

        If RibbonItem.Status = VeltaNoRibbonItem.Statuses.NotEnabled Then Exit Sub

        ResetObjectInCreation(RibbonItem)

        Select Case RibbonItem.FunctionCall
            Case "CreateImage"

                ' The image dialog opens in the environment's images folder. Nothing means the
                ' user cancelled, which closes the function call, repaints and disables the ribbon
                ' item.
                Dim FilePath As String = VeltaNoGlobalStuff.Session.ActiveUI.ShowOpenFileDialog(Me.RootGraphicalEditorItem.SourceVeltaNoObject.Environment(True).ImagesPath, "", "")

                If FilePath Is Nothing Then

                    Me.CloseGraphicalEditorUserFunctionCall(RibbonItem.FunctionCall)

                    Me.Invalidate()

                    RibbonItem.Status = VeltaNoRibbonItem.Statuses.NotEnabled

                    Exit Sub

                End If

                ' The chosen path is stored in a shared member of VeltaNoImageObject rather than
                ' on this display. Function calls other than CreateImage do nothing more here.
                VeltaNoImageObject.LastSelectedImageFilePath = FilePath

        End Select

    End Sub
    ''' <summary>
    ''' The object in creation also becomes this display's source object. Resetting the flag marks
    ''' that its first construction points still have to be created. The new editor item is built
    ''' with this display as owner and selected, but is not stored in a field here.
    ''' </summary>
    Private Sub SetObjectCreationMode(ByVal ObjectInCreation As VeltaNoGraphicalObject, ByVal NumberOfConstructionPointsNeeded As Integer)
        Me.ObjectInCreation = ObjectInCreation
        Me.SourceVeltaNoObject = Me.ObjectInCreation
        Me.NumberOfConstructionPointForCreation = NumberOfConstructionPointsNeeded
        Me.InitialObjectInCreationConstructionPointsCreated = False
        Dim NewGraphicalEditorItem As New VeltaNoGraphicalEditorItem(Me.ObjectInCreation, Me, Nothing)
        NewGraphicalEditorItem.Selected = True
    End Sub


#End Region

    ''' <summary>
    ''' Needs a view, an editor form and rotation allowed by the form. A disabled ribbon item ends
    ''' any rotation as a cancel. Otherwise the first selected item's current angle is recorded as
    ''' the starting angle before the rotate call is registered and the display repainted.
    ''' </summary>
    Public Sub InitialiseRotateObject(ByVal RibbonItem As VeltaNoRibbonItem)

        If Me.GetView Is Nothing Then Exit Sub

        If Me.GetView.ParentVeltaNoEditorForm Is Nothing Then Exit Sub

        If Me.GetView.ParentVeltaNoEditorForm.CheckForRotateEnable = False Then Exit Sub

        If RibbonItem.Status = VeltaNoRibbonItem.Statuses.NotEnabled Then

            Me.CloseGraphicalEditorUserFunctionCall("CancelRotateObject")

        Else

            Dim ItemToRotate As VeltaNoGraphicalEditorItem = TryCast(Me.GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems(0), VeltaNoGraphicalEditorItem)

            Me.InitialAngleValue = ItemToRotate.SourceVeltaNoGraphicalElement.Angle(Nothing)

            VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("InitialiseRotateObject", False)

            Me.Invalidate()

        End If

    End Sub


    ''' <summary>
    ''' Leaves InitialAngleValue unchanged when there is no view, UI or selection, or when the first
    ''' selected item is not a graphical editor item with a source element.
    ''' </summary>
    Private Sub SetInitialAngleValue()

        If Me.GetView Is Nothing Then Exit Sub

        If Me.GetView.ParentVeltaNoUI Is Nothing Then Exit Sub

        If Me.GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Count = 0 Then Exit Sub

        Dim GraphicalItem As VeltaNoGraphicalEditorItem = TryCast(Me.GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems(0), VeltaNoGraphicalEditorItem)

        If GraphicalItem Is Nothing = False AndAlso GraphicalItem.SourceVeltaNoGraphicalElement Is Nothing = False Then InitialAngleValue = GraphicalItem.SourceVeltaNoGraphicalElement.Angle(Nothing)

    End Sub

    Public Sub RotateObject()

        ' Refresh suspension is lifted before the rotate call is closed.
        VeltaNoGlobalStuff.Session.SuspendRefresh = False

        Me.CloseGraphicalEditorUserFunctionCall("RotateObject")

    End Sub
    ''' <summary>
    ''' Holding Shift lets the user pick the block class in an explorer, which is filtered by the
    ''' "Classes" query when the native query provides one. An empty pick resets the idle functions.
    ''' Without Shift, the "Work block" class is used.
    ''' </summary>
    Public Sub CreateGraphicalBlock()

        If Me.GetView Is Nothing Then Exit Sub

        If Me.GetView.ParentVeltaNoEditorForm Is Nothing Then Exit Sub

        If Me.GetView.ParentVeltaNoEditorForm.CheckForCreateGroupingEnable = False Then Exit Sub

        Dim NewBlockClass As VeltaNoClass = Nothing

        Select Case My.Computer.Keyboard.ShiftKeyDown

            Case True

                Dim TestGraphicalBlock As VeltaNoClass = Me.SourceVeltaNoObject.Environment(True).GetClassByName("Graphical block")

                If TestGraphicalBlock Is Nothing Then
                    VeltaNoGlobalStuff.Session.ShowMessage("Can't locate Graphical Block class." & vbCrLf & vbCrLf & "Block creation cancelled.", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                    Exit Sub
                End If

                Dim LayoutQuery As Dictionary(Of String, VeltaNoExplorerQuery) = TestGraphicalBlock.Environment(True).GetNativeQueryForObjet(TestGraphicalBlock, Nothing)

                Dim Query As VeltaNoExplorerQuery = Nothing

                If LayoutQuery.ContainsKey("Classes") Then Query = LayoutQuery("Classes")

                Dim ObjectList As List(Of VeltaNoObject) = Me.GetView.ParentVeltaNoForm.ShowExplorer(TestGraphicalBlock,
                                                                               VeltaNoInterfaces.VeltaNoViewSetups.NormalView,
                                                                               VeltaNoInterfaces.TreeViewSetups.MultiSelect,
                                                                               "", Query, True, "", False, False, False, False)

                If ObjectList Is Nothing OrElse ObjectList.Count = 0 Then

                    Me.GetView.ParentVeltaNoForm.ResetIdleFunctions()
                    Exit Sub

                End If

                ' Only the first picked object is used, and it must be a VeltaNoClass.
                NewBlockClass = TryCast(ObjectList(0), VeltaNoClass)

                If NewBlockClass Is Nothing Then
                    VeltaNoGlobalStuff.Session.ShowMessage("You must select a Graphical Object class." & vbCrLf & vbCrLf & "Block creation cancelled.", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)

                    Exit Sub

                End If

            Case Else

                NewBlockClass = Me.SourceVeltaNoObject.Environment(True).GetClassByName("Work block")

        End Select

        Me.BlockCreatingClass = NewBlockClass

        VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("CreateGraphicalBlock", False)

        ' The class setting "Required points for creation" decides the flow. With 0, the block is
        ' created at once with no points. With 1, the display waits for one click, shows the cross
        ' and prompts for the insertion point. Other values only register the call.
        Select Case CInt(Me.BlockCreatingClass.GetOverloadedSettingByName("Required points for creation").Value(True))

            Case 0
                Me.CreateBlockAfterClicks(New List(Of Point))

            Case 1

                Me.ResetExpectedUserClicks(1)

                Me.DrawCross = True

                VeltaNoGlobalStuff.Session.ShowMessage(VeltaNoGlobalStuff.Session.Messages.GetMessage("VeltaNoGraphicalBlock_SetInsertionPoint"))

        End Select

    End Sub

    Public Function CreateTitleBlock() As VeltaNoTitleBlock

        If Me.GetView Is Nothing Then Return Nothing

        If Me.GetView.ParentVeltaNoEditorForm Is Nothing Then Return Nothing

        If Me.GetView.ParentVeltaNoEditorForm.CheckForCreateGroupingEnable = False Then Return Nothing

        ' The title block class comes from the session environment, not from the source object's
        ' environment used by the other creation methods.
        Me.BlockCreatingClass = VeltaNoGlobalStuff.Session.Environment(True).GetClassByName("Title Block")

        VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("CreateTitleBlock", False)

        ' A title block is created at once with no clicks, and the call is closed before
        ' returning. The result is Nothing when the created block is not a VeltaNoTitleBlock.
        Dim TitleBlock As VeltaNoTitleBlock = TryCast(CreateBlockAfterClicks(New List(Of Point)), VeltaNoTitleBlock)

        If TitleBlock Is Nothing = False Then TitleBlock.DrawContour = True

        Me.CloseGraphicalEditorUserFunctionCall("CreateTitleBlock")

        Return TitleBlock


    End Function

    ''' <summary>
    ''' The grouping class is looked up only to read its required point count; unlike blocks, it is
    ''' not stored in BlockCreatingClass here.
    ''' </summary>
    Public Sub CreateSubSchematic()

        If Me.GetView Is Nothing Then Exit Sub

        If Me.GetView.ParentVeltaNoEditorForm Is Nothing Then Exit Sub

        If Me.GetView.ParentVeltaNoEditorForm.CheckForCreateGroupingEnable = False Then Exit Sub

        Dim TestGraphicalGrouping As VeltaNoClass = Me.SourceVeltaNoObject.Environment(True).GetClassByName("Graphical grouping")

        If TestGraphicalGrouping Is Nothing Then

            VeltaNoGlobalStuff.Session.ShowMessage("Can't locate Graphical grouping class." & vbCrLf & vbCrLf & "Block creation cancelled.", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)

            Exit Sub

        End If


        VeltaNoGlobalStuff.Session.InitialiseUserFunctionCall("CreateSubSchematic", False)

        ' As for blocks: 0 points creates the sub-schematic at once, and 1 point waits for a click
        ' with the cross shown and an insertion prompt.
        Select Case CInt(TestGraphicalGrouping.GetOverloadedSettingByName("Required points for creation").Value(True))

            Case 0
                Me.CreateSubSchematicAfterClicks(New List(Of Point))

            Case 1

                Me.ResetExpectedUserClicks(1)

                Me.DrawCross = True

                VeltaNoGlobalStuff.Session.ShowMessage(VeltaNoGlobalStuff.Session.Messages.GetMessage("VeltaNoGraphicalGrouping_SetInsertionPoint"))

        End Select

    End Sub

    ''' <summary>
    ''' Finishes a pending creation once the expected clicks are collected, passing UserClicks to
    ''' the matching creation method and then resetting the form's idle functions. Only
    ''' "CreateGraphicalBlock" and "CreateGraphicalGrouping" are handled; other idle functions do
    ''' nothing.
    ''' </summary>
    Private Sub ProcessFunctionAfterRequiredClicks()

        Try

            Select Case Me.CurrentIdleFunction

                Case "CreateGraphicalBlock"

                    Me.CreateBlockAfterClicks(Me.UserClicks)

                    Me.GetView.ParentVeltaNoEditorForm.ResetIdleFunctions()

                Case "CreateGraphicalGrouping"

                    Me.CreateSubSchematicAfterClicks(Me.UserClicks)

                    Me.GetView.ParentVeltaNoEditorForm.ResetIdleFunctions()

            End Select

        Catch ex As Exception

            ' Any failure during creation puts the form back to idle, provided the view and form
            ' still exist.
            If Me.GetView Is Nothing = False AndAlso Me.GetView.ParentVeltaNoForm Is Nothing = False Then Me.GetView.ParentVeltaNoForm.SetToIdle(True, True)

        End Try

    End Sub

#End Region

End Class
