' Draws a layout block instance as a strip that stretches along a line from the instance's
' Position to a second construction point, Point1, whose stored position is relative to the
' instance. The strip's angle (InducedAngle) and its displayed width (the distance between the two
' points, live mouse-drag offsets included) are both derived from Point1. The instanced block's
' repeatable content is tiled along that line until the length is filled, clipped to the rotated
' strip, and then its non-repeated content is drawn over it. Cached values use 361 as a "not
' computed" angle and are cleared by the reset overrides, and by Draw whenever one of this
' instance's points is being dragged. SetLength and UpdateLayedOutWorkObjectWidth copy the
' stretched length back into the instanced block's Width.
Imports System.Drawing.Drawing2D

Partial Public Class VeltaNoStretchableLayoutInstance
    Inherits VeltaNoLayoutInstance

    ''' <summary>
    ''' Creates an instance with no parent or construction points. Point1 then resolves lazily from
    ''' the ConstructionPoints list.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoLayoutBlock, _
                    ByVal InstancedLayoutBlock As VeltaNoLayoutBlock, _
                    ByVal ReferencePosition As Point, _
                    Optional ByVal ClassName As String = "Stretchable Layout instance", _
                    Optional ByVal IsSystem As Boolean = False, _
                    Optional ByVal [ReadOnly] As Boolean = False, _
                    Optional ByVal FromDerivedClass As Boolean = False, _
                    Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing)
        ' Passes True in the FromDerivedClass slot so the child-added notification is left to this
        ' constructor. This constructor raises ObjectChildAdded only after Point1 exists, and only
        ' when it is not itself being called from a further derived class, which raises the event
        ' on its own once it is fully built.
        MyBase.New(Parent, InstancedLayoutBlock, ReferencePosition, _
                   ClassName, IsSystem, [ReadOnly], True, GraphicalContext)
        ' Point1 is built here and stored directly in the cache, so it is available before any
        ' reset. After a reset it is found again through the ConstructionPoints list.
        _CashedPoint1 = New VeltaNoConstructionPoint(Me, "Construction Point", ReferencePosition.X, ReferencePosition.Y, True, False, True)
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If

    End Sub


    ''' <summary>
    ''' Holds the second construction point. It is Nothing until it is resolved or set, and
    ''' ResetCashedValues clears it.
    ''' </summary>
    Private _CashedPoint1 As VeltaNoConstructionPoint = Nothing
    Public ReadOnly Property Point1() As VeltaNoConstructionPoint
        Get
            ' Lazy lookup takes the second entry of ConstructionPoints. When there are fewer than
            ' two entries, the cache stays Nothing and Nothing is returned.
            If _CashedPoint1 Is Nothing Then
                If ConstructionPoints.Count > 1 Then
                    _CashedPoint1 = ConstructionPoints.List.Item(1)
                End If
            End If
            Return _CashedPoint1
        End Get
    End Property

    ''' <summary>
    ''' The value 361 marks the angle as not computed, because any real angle is at most 360. Both
    ''' reset overrides restore this value.
    ''' </summary>
    Private _CashedInducedAngle As Integer = 361
    Public ReadOnly Property InducedAngle() As Integer
        Get
            ' Because Or binds looser than AndAlso, the angle is recomputed when the cache is
            ' empty, or when Point1 is the captured point and the mouse has moved. While Point1 is
            ' dragged, each read therefore reflects the live position, and that value stays in the
            ' cache.
            If _CashedInducedAngle > 360 _
            Or Not VeltaNoConstructionPoint.ConstructionPointMouseDelta.IsEmpty AndAlso _
             VeltaNoConstructionPoint.MouseCapturedConstructionPoint Is Point1 Then
                ' Point1's stored position is relative to the instance. The angle is therefore
                ' measured against a reference line through the origin along the positive X axis,
                ' and the live drag delta is added first when Point1 is captured.
                Dim TempPoint As Point = Point1.StoredPosition
                If VeltaNoConstructionPoint.MouseCapturedConstructionPoint Is Point1 Then
                    TempPoint.Offset(VeltaNoConstructionPoint.ConstructionPointMouseDelta)
                End If
                _CashedInducedAngle = _
                VeltaNoGraphicalObject.GetAngleBetweenLines(New Point(2000, 0), New Point(0, 0), TempPoint)
                ' A result of 360 is folded to 0, so a strip pointing along the positive X axis
                ' always reports 0.
                If _CashedInducedAngle = 360 Then
                    _CashedInducedAngle = 0
                End If
            End If
            Return _CashedInducedAngle
        End Get
    End Property

    ''' <summary>
    ''' Classifies the strip from Point1's stored offset. X = 0 is tested first, so (0,40) and even
    ''' (0,0) are Vertical, (50,0) is Horizontal, and (30,40) is Oblic.
    ''' </summary>
    Private ReadOnly Property Orientation(ByVal GraphicalContext As VeltaNoDictionary) As Orientations
        Get
            With Point1.StoredPosition
                Select Case True
                    Case .X = 0
                        Return Orientations.Vertical
                    Case .Y = 0
                        Return Orientations.Horizontal
                    Case Else
                        Return Orientations.Oblic
                End Select
            End With
        End Get
    End Property

    Public Shared Property Point1BeingMoved() As Boolean = False

    Public Overrides Function ResetCashedValues( _
    ByVal ResetChildrenCash As Boolean, _
    Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        ' If the base reset reports False, this method returns False at once and the local caches
        ' are left untouched.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then
            Return False
        End If
        ' Clearing Point1 forces the next read to look it up again from ConstructionPoints instead
        ' of keeping a stale reference.
        _CashedPoint1 = Nothing
        _CashedInducedAngle = 361
        Return True
    End Function

    Public Overrides Function ResetGraphicalCashes( _
Optional ByVal SkipParentReset As Boolean = False, _
Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) Then
            Return False
        End If
        ' Only the angle is cleared here, while the Point1 reference is kept, unlike in
        ' ResetCashedValues.
        _CashedInducedAngle = 361
        Return True
    End Function

    ''' <summary>
    ''' The strip keeps the instanced block's X, Y and height, but its width is the live distance
    ''' between the two construction points. Rotation by InducedAngle is applied later, when the
    ''' path is drawn.
    ''' </summary>
    Protected Overrides Function GetDisplayedArea() As System.Drawing.Rectangle
        Return New Rectangle With {.Y = InstanceOf.DisplayedArea.Y, _
                                      .X = InstanceOf.DisplayedArea.X, _
                                      .Height = InstanceOf.DisplayedArea.Height, _
                                 .Width = GetDistanceBetweenConstructionPoints()}
    End Function

    ''' <summary>
    ''' Position is treated as the origin (0,0) plus its own drag offset, and Point1 as its stored
    ''' relative offset plus its drag offset. With Point1 stored at (30,40) and no drag, the width
    ''' is the distance from (0,0) to (30,40).
    ''' </summary>
    Private Function GetDistanceBetweenConstructionPoints() As Integer
        Dim Point1Position As New System.Drawing.Point
        Point1Position.Offset(Position.GetMouseOffSetPoint())
        Dim Point2Position As System.Drawing.Point = Point1.StoredPosition
        Point2Position.Offset(Point1.GetMouseOffSetPoint())
        Return VeltaNoGraphicalObject.GetDistanceBetweenPoints(Point1Position, Point2Position)
    End Function

    ''' <summary>
    ''' Builds the strip's centre line from the origin to Point1, applying both drag offsets at the
    ''' given zoom. It returns Nothing when there are no construction points.
    ''' </summary>
    Protected Function GetDrawingPath(Optional ByVal ZoomRatio As Single = 1) As GraphicsPath
        If ConstructionPoints.Count = 0 Then Return Nothing
        Dim DrawingPath As New GraphicsPath
        Dim Point1Position As New System.Drawing.Point
        Point1Position.Offset(Position.GetMouseOffSetPoint(ZoomRatio))
        Dim Point2Position As System.Drawing.Point = Point1.StoredPosition
        Point2Position.Offset(Point1.GetMouseOffSetPoint(ZoomRatio))
        DrawingPath.AddLine(Point1Position, Point2Position)
        Return DrawingPath
    End Function

    ''' <summary>
    ''' Converts an absolute position into Point1's relative offset by subtracting the instance's
    ''' context position. With a context position of (100,50), a new position of (160,50) gives the
    ''' offset (60,0).
    ''' </summary>
    Public Sub SetPoint1Position(ByVal Context As VeltaNoDictionary, ByVal NewPosition As Drawing.Point)
        Point1.RelativeX(1, False) = NewPosition.X - GetContextPosition(Context).X
        Point1.RelativeY(1, False) = NewPosition.Y - GetContextPosition(Context).Y
    End Sub

    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, _
                                       ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, _
                                       ByVal ZoomRatio As Single, _
                                       ByVal ShowGrid As Boolean, _
                                       ByVal BackColor As System.Drawing.Color, _
                                       Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, _
                                       Optional ByVal ConsiderScale As Boolean = True, _
                                       Optional ByVal ForThumbnail As Boolean = False, _
                                       Optional ByVal ShowEmptyAttributeNames As Boolean = False, _
                                       Optional ByVal SourceScale As Single = 1, _
                                        Optional ByVal SourcePosition As Point = Nothing, _
                                        Optional ByVal MarginOffSet As Point = Nothing)
        'Draw not instanced objects of InstanceOf

        If ShouldResetCashedValueBeforeDraw() Then
            ' During a drag of one of this instance's points, the caches are cleared so the angle
            ' and width used below follow the mouse. This happens before the null checks that
            ' follow.
            ResetCashedValues(True)
        End If

        ' The first context entry is the parent element, and its Scale is used when the margin
        ' offset is applied to the clip path.
        Dim ParentGraphicalElement As VeltaNoGraphicalElement = Context.List.Item(0)

        If InstanceOf Is Nothing Then
            Exit Sub
        End If

        If InstanceOf.ParentWorkObject Is Nothing Then
            Exit Sub
        End If

        ' The current clip is copied so it can be restored once the tiles are drawn. Without the
        ' restore, the clip would stay limited to the strip for the rest of the drawing.
        Dim PrevClipRegion As Region = GraphicalDisplayGraphics.Clip.Clone

        Dim FullTextAngle As Integer = GetPertinentAngle(Context)
        Dim FullScale As Single
        GetScaleFactors(Context, ZoomRatio, FullScale, ConsiderScale)

        Dim StoragePath As GraphicsPath = New GraphicsPath
        ' The displayed area is rotated by the pertinent angle, which includes InducedAngle, and
        ' then translated. It is used both as the clip for the tiles and as the contour path.
        StoragePath.AddRectangle(DisplayedArea)

        Dim CurrentPosition As Point = GetContextPosition(Context)

        ' The translation is made in unzoomed units, so the pixel offset is divided by the zoom.
        ' For example, an offset of 40 at zoom 2 becomes 20.
        Dim OffsetX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim OffSetY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
        Dim TotalOffSet As New Point(OffsetX, OffSetY)

        GraphicalDisplayGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

        Dim TranslatedPath As GraphicsPath = _
            GetScaledAndTranslatedPath(StoragePath, FullScale, ZoomRatio, FullTextAngle, CurrentPosition, TotalOffSet)

        TranslatedPath = GetPathOffSetted(TranslatedPath, ZoomRatio * ParentGraphicalElement.Scale, MarginOffSet)

        GraphicalDisplayGraphics.SetClip(New Region(TranslatedPath), Drawing2D.CombineMode.Intersect)

        Dim RawWidth As Integer = InstanceOf.DisplayedAreaBasedOnContent.Width
        ' One tile step is the content width scaled and turned to the strip's angle. Adding it
        ' repeatedly lays the copies end to end along the line.
        Dim OffSet As Point = GetRedundantOffSet(RawWidth, FullScale, FullTextAngle)
        Dim NewOffSet As Point = DrawingAreaOffSet
        ' The context is copied and extended with the instanced block so nested drawing sees it as
        ' the innermost element, and the caller's context is not changed.
        Dim RedundancyContext As New VeltaNoDictionary(Context)
        RedundancyContext.Add(InstanceOf, "")
        Dim Power As Integer = 0
        ' Tiles are drawn while Power times RawWidth does not exceed the strip width. With
        ' RawWidth 100 and width 250, Power takes the values 0, 1 and 2, so three copies are drawn
        ' and the last one is cut off by the clip.
        While Power * RawWidth <= DisplayedArea.Width
            InstanceOf.DrawRedundancy(RedundancyContext, GraphicalDisplayGraphics, _
                                                   ZoomRatio, BackColor, ParentLayoutBlock.ActiveLayer, NewOffSet, MarginOffSet)
            NewOffSet.Offset(OffSet)
            Power += 1
        End While

        ' The clip is restored before the non-repeated content is drawn, so that content is not
        ' cut to the strip.
        GraphicalDisplayGraphics.Clip = PrevClipRegion

        InstanceOf.DrawUnredundentObjects(RedundancyContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, ParentLayoutBlock.ActiveLayer, DrawingAreaOffSet, MarginOffSet)

        ' The contour is outlined only on the main view layer, and only when the instanced block
        ' asks for it. The path is disposed only after this use.
        If GetContextActiveLayer(Context) = VeltaNoLayoutBlock.Layers.MainView And InstanceOf.DrawContour Then
            GraphicalDisplayGraphics.DrawPath(InstanceOf.ContourPen(FullScale), TranslatedPath)
        End If
        TranslatedPath.Dispose()

        ' Sub-instanced objects are drawn last, at the unshifted drawing offset, so they appear
        ' above the tiles.
        InstanceOf.DrawSubInstanced(RedundancyContext, GraphicalDisplayGraphics, _
                                                      ZoomRatio, BackColor, ParentLayoutBlock.ActiveLayer, DrawingAreaOffSet, True, , , SourcePosition, MarginOffSet)

    End Sub

    ''' <summary>
    ''' Returns True only when a construction point is captured, belongs to this instance, and the
    ''' mouse has moved. Any one of these failing leaves the caches in place.
    ''' </summary>
    Private Function ShouldResetCashedValueBeforeDraw() As Boolean
        If VeltaNoConstructionPoint.MouseCapturedConstructionPoint Is Nothing OrElse _
        Not ConstructionPoints.ContainsKey(VeltaNoConstructionPoint.MouseCapturedConstructionPoint.ID) OrElse _
        VeltaNoConstructionPoint.ConstructionPointMouseDelta.IsEmpty Then
            Return False
        End If
        Return True
    End Function

    Public Overrides Sub DrawSelected(ByVal Context As VeltaNoDictionary, _
                                          ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, _
                                          ByVal ZoomRatio As Single, _
                                          ByVal BackColor As System.Drawing.Color, ByVal ForActiveView As Boolean, _
                                          Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, _
                                          Optional ByVal DrawParentGrouping As Boolean = True, _
                                          Optional ByVal DrawConstructionPoints As Boolean = True, _
                                          Optional ByVal ConsiderScale As Boolean = True, _
                                          Optional ByVal SourceAngle As Integer = Nothing, _
                                          Optional ByVal SourceScale As Single = 1, _
                                          Optional ByVal SourcePosition As Point = Nothing, _
                                          Optional ByVal MarginOffSet As Point = Nothing)

        'The basic drawing (InstanntedObject)
        If InstanceOf Is Nothing Then
            Exit Sub
        End If

        If InstanceOf.ParentWorkObject Is Nothing Then
            Exit Sub
        End If

        ' Nothing is drawn while the instance is still being created.
        If InCreation Then Exit Sub

        ' The normal rendering is drawn first, without the grid, so the highlight fill and the
        ' selection contours sit on top of it.
        Draw(Context, GraphicalDisplayGraphics, ZoomRatio, False, BackColor, DrawingAreaOffSet, ConsiderScale, , , , , MarginOffSet)

        'The path

        Dim ParentGraphicalElement As VeltaNoGraphicalElement = Context.List.Item(0)

        Dim StoragePath As GraphicsPath = New GraphicsPath
        ' The path is rebuilt here from GetDisplayedArea rather than from DisplayedArea, and is
        ' then rotated and translated the same way as in Draw.
        StoragePath.AddRectangle(GetDisplayedArea)

        Dim FullTextAngle As Integer = GetPertinentAngle(Context)
        Dim CurrentPosition As Point = GetContextPosition(Context)
        Dim FullScale As Single
        GetScaleFactors(Context, ZoomRatio, FullScale, ConsiderScale)

        Dim OffsetX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim OffSetY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
        Dim TotalOffSet As New Point(OffsetX, OffSetY)

        GraphicalDisplayGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

        Dim TranslatedPath As GraphicsPath = _
            GetScaledAndTranslatedPath(StoragePath, FullScale, ZoomRatio, _
                                                      FullTextAngle, CurrentPosition, TotalOffSet)

        TranslatedPath = GetPathOffSetted(TranslatedPath, ZoomRatio * ParentGraphicalElement.Scale, MarginOffSet)

        Dim FillingBrush As SolidBrush = InstanceOf.HighlightedBrush(BackColor)
        GraphicalDisplayGraphics.FillPath(FillingBrush, TranslatedPath)
        GraphicalDisplayGraphics.DrawPath(InstanceOf.ContourPen(ZoomRatio), TranslatedPath)
        GraphicalDisplayGraphics.DrawPath(InstanceOf.SelectedContourPen(BackColor, ZoomRatio), TranslatedPath)

        TranslatedPath.Dispose()

        ' Handles for Position and Point1 are drawn only when no construction point is being
        ' dragged. Each handle gets its own context copy extended with that point.
        If VeltaNoConstructionPoint.ConstructionPointMouseDelta.IsEmpty Then
            'Points
            Dim PointContext As New VeltaNoDictionary(Context)
            PointContext.Add(Position, "")
            Position.DrawSelected(PointContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, True, True, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
            PointContext = New VeltaNoDictionary(Context)
            PointContext.Add(Point1, "")
            Point1.DrawSelected(PointContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, True, True, SourceAngle, SourceScale, SourcePosition, MarginOffSet)

        End If
    End Sub


    Public Overrides Sub DrawMouseOver(ByVal Context As VeltaNoDictionary, _
                                      ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, _
                                      ByVal ZoomRatio As Single, _
                                      ByVal BackColor As System.Drawing.Color, _
                                      Optional ByVal ConsiderScale As Boolean = True, _
                                      Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, _
                                      Optional ByVal BrushForHighlight As SolidBrush = Nothing, _
                                      Optional ByVal SourceAngle As Integer = Nothing, _
                                      Optional ByVal SourceScale As Single = 1, _
                                        Optional ByVal SourcePosition As Point = Nothing, _
                                        Optional ByVal MarginOffSet As Point = Nothing)


        ' The strip's normal rendering is drawn first, and the hover fill over the same rotated
        ' area is laid on top of it.
        Draw(Context, GraphicalDisplayGraphics, ZoomRatio, False, BackColor, DrawingAreaOffSet, ConsiderScale, , , , , MarginOffSet)

        'The path
        Dim ParentGraphicalElement As VeltaNoGraphicalElement = Context.List.Item(0)

        GraphicalDisplayGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

        Dim StoragePath As GraphicsPath = New GraphicsPath
        StoragePath.AddRectangle(DisplayedArea)

        Dim FullScale As Single
        GetScaleFactors(Context, ZoomRatio, FullScale, ConsiderScale)
        Dim OffsetX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim OffSetY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
        GraphicalDisplayGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

        Dim TotalOffSet As New Point(OffsetX, OffSetY)

        Dim FullTextAngle As Integer = GetPertinentAngle(Context)
        Dim CurrentPosition As Point = GetContextPosition(Context)

        Dim TranslatedPath As GraphicsPath = _
            GetScaledAndTranslatedPath(StoragePath, FullScale, ZoomRatio, _
                                                      FullTextAngle, CurrentPosition, TotalOffSet)

        TranslatedPath = GetPathOffSetted(TranslatedPath, ZoomRatio * ParentGraphicalElement.Scale, MarginOffSet)
        Dim FillingBrush As SolidBrush
        ' A brush supplied by the caller takes precedence. Otherwise the instanced block's
        ' highlight brush for this background is used.
        If BrushForHighlight Is Nothing Then
            FillingBrush = InstanceOf.HighlightedBrush(BackColor)
        Else
            FillingBrush = BrushForHighlight
        End If
        GraphicalDisplayGraphics.FillPath(FillingBrush, TranslatedPath)

        TranslatedPath.Dispose()
    End Sub

    Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, ByVal AbsoluteMousePosition As Point, _
                                        ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, _
                                        ByVal ZoomRatio As Single, ByVal SelectedObjects As VeltaNoSelectedUIItemList, _
                                        Optional ByVal ConsiderScale As Boolean = True, _
                                        Optional ByVal SurfaceTest As Boolean = False, _
                                        Optional ByVal SourceScale As Single = 1, _
                                          Optional ByVal ShowEmptyAttributeNames As Boolean = False, _
                                        Optional ByVal SourcePosition As Point = Nothing, _
                                        Optional ByVal MarginOffSet As Point = Nothing) _
                                        As VeltaNoGraphicalElement

        ' When this instance is selected, Point1's handle is tested first, so a click on it
        ' returns the point rather than the strip. In every other case the base hit test decides.
        If SelectedObjects.ContainsVeltaNoObject(Me) Then
            Dim PointContext As New VeltaNoDictionary(Context)
            PointContext.Add(Point1, "")
            If Not Point1.HitTest(PointContext, AbsoluteMousePosition, _
                                        GraphicalDisplayGraphics, ZoomRatio, _
                                        SelectedObjects, ConsiderScale, _
                                        SurfaceTest, , , , MarginOffSet) Is Nothing Then
                Return Point1
            End If
        End If

        Return MyBase.HitTest(Context, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, _
                                SelectedObjects, ConsiderScale, SurfaceTest, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)

    End Function

    ''' <summary>
    ''' The strip's own angle is added to the context angle. For example, a context angle of 30 and
    ''' Point1 straight along Y at 90 give 120.
    ''' </summary>
    Public Overrides Function GetPertinentAngle(ByVal GraphicalContext As VeltaNoDictionary) As Integer
        Return GetContextAngle(GraphicalContext) + InducedAngle
    End Function

    ''' <summary>
    ''' Copies the stretched length into the instanced block's Width, resets only the parent's own
    ''' caches, and notifies that its children changed. A zero width is skipped, and any exception
    ''' is caught and ignored.
    ''' </summary>
    Public Sub UpdateLayedOutWorkObjectWidth()
        Try
            If DisplayedArea.Width = 0 Then Exit Sub
            InstanceOf.Width = DisplayedArea.Width
            InstanceOf.Parent.ResetCashedValues(False)
            InstanceOf.Parent.RaiseEvent_ObjectChildrenChanged()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Degrees are converted to radians, and a vector of length RawWidth times FullScale is
    ''' returned along that angle. With RawWidth 100, scale 0.5 and angle 90, cos is 0 and sin is 1,
    ''' giving (0,50).
    ''' </summary>
    Private Function GetRedundantOffSet(ByVal RawWidth As Integer, _
                                            ByVal FullScale As Double, ByVal FullAngle As Integer) As Point
        Dim ScaledWidth As Double = RawWidth * FullScale
        Dim ConvertedAngle As Double = FullAngle * Math.PI / 180
        Dim LengthCos As Double = Math.Cos(ConvertedAngle)
        Dim LengthSin As Double = Math.Sin(ConvertedAngle)
        Return New Point With {.X = CInt(LengthCos * ScaledWidth), _
                  .Y = CInt(LengthSin * ScaledWidth)}

    End Function


    ''' <summary>
    ''' For an axis-aligned strip whose Point1 points in the negative direction, the endpoints are
    ''' swapped so Point1 points in the positive direction. With Position at (100,20) and Point1 at
    ''' (-50,0), DeltaX is -50, Position becomes (50,20) and Point1 becomes (50,0), so the same
    ''' segment is covered. Oblique strips are left unchanged, and any exception is ignored.
    ''' </summary>
    Public Overrides Sub NormaliseCoordinates()
        Try
            Select Case True
                Case Point1.StoredPosition.Y = 0
                    If Point1.StoredPosition.X < 0 Then
                        Dim DeltaX As Integer = Point1.StoredPosition.X
                        Position.StoredPosition = New Point(Position.StoredPosition.X + DeltaX, Position.StoredPosition.Y)
                        Point1.StoredPosition = New Point(Point1.StoredPosition.X - 2 * DeltaX, 0)
                    End If
                Case Point1.StoredPosition.X = 0
                    If Point1.StoredPosition.Y < 0 Then
                        Dim DeltaY As Integer = Point1.StoredPosition.Y
                        Position.StoredPosition = New Point(Position.StoredPosition.X, Position.StoredPosition.Y + DeltaY)
                        Point1.StoredPosition = New Point(0, Point1.StoredPosition.Y - 2 * DeltaY)
                    End If
                Case Else

            End Select
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Rotating by the negative strip angle maps a point back into the strip's unrotated frame,
    ''' where the strip runs along the X axis.
    ''' </summary>
    Public Overrides Function GetUnRotatedPoint(ByVal SourcePoint As System.Drawing.Point) As System.Drawing.Point
        Return VeltaNoGraphicalElement.RotatePoint(SourcePoint, -InducedAngle)
    End Function

    ''' <summary>
    ''' Restricts a drag delta to the strip's axis. A delta of (5,7) becomes (5,0) for a Horizontal
    ''' strip and (0,7) for a Vertical one, while an Oblic strip keeps the full delta.
    ''' </summary>
    Public Function FilterDeltaAcordingToOrientation(ByVal SourceDelta As Point, ByVal GraphicalContext As VeltaNoDictionary) As Point
        Select Case Orientation(GraphicalContext)
            Case Orientations.Horizontal
                Return New Point(SourceDelta.X, 0)
            Case Orientations.Vertical
                Return New Point(0, SourceDelta.Y)
            Case Else
                Return SourceDelta
        End Select
    End Function

    ''' <summary>
    ''' Rotates Point1's relative offset about the instance's Position, so the strip turns about its
    ''' start while its length stays the same.
    ''' </summary>
    Public Sub Rotate90Left()
        Point1.StoredPosition = VeltaNoGraphicalElement.RotatePoint(Point1.StoredPosition, 90)
    End Sub

    Public Sub Rotate90Right()
        Point1.StoredPosition = VeltaNoGraphicalElement.RotatePoint(Point1.StoredPosition, -90)
    End Sub

    ''' <summary>
    ''' Keeps the current direction and changes only the length. A vector (LengthValue,0) is rotated
    ''' by InducedAngle, which is read before Point1 changes. The caches are cleared before the
    ''' width update so that UpdateLayedOutWorkObjectWidth reads a DisplayedArea based on the new
    ''' Point1.
    ''' </summary>
    Public Sub SetLength(ByVal LengthValue As Integer)
        Dim BaseVector As New Point(LengthValue, 0)
        Dim Angle As Single = InducedAngle
        Point1.StoredPosition = VeltaNoGraphicalObject.GetRotatedPoint(BaseVector, Angle)
        ResetCashedValues(True)
        UpdateLayedOutWorkObjectWidth()
    End Sub


End Class
