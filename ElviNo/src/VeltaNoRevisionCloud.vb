' Turns a polyline object into a closed revision cloud outline. Once creation ends, GetDrawingPath
' puts a full circle of MaxBorderArcRadius on every vertex of the base polyline path and a row of
' bulge circles along every edge, including the closing edge, while ClipPath keeps the plain
' polygon. Draw, DrawMouseOver and DrawSelected stroke the bulge path with the polygon interior
' excluded from the clip, so only the outer arcs show. HitTest reuses that polygon to ignore
' clicks inside the cloud, and GetExportedObjects samples the same bulge centres as points. The
' cached clip path and radius are cleared through ResetCashedValues and UpdateCashedProperty, and
' while InCreation is True the drawing path falls back to the plain polyline.
Imports System.Drawing

Public Class VeltaNoRevisionCloud
    Inherits VeltaNoPolylineObject

    ''' <summary>
    ''' Forwards the blank-creation flag unchanged to the polyline base and raises no parent event.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As ElviNo.VeltaNoObject, _
                   Optional ByVal Points As System.Collections.Generic.List(Of System.Drawing.Point) = Nothing, _
                   Optional ByVal SegmentColor As System.Drawing.Color = Nothing, _
                   Optional ByVal LineStyle As ElviNo.VeltaNoDrawingObject.LineStyles = VeltaNoDrawingObject.LineStyles.Plain, _
                   Optional ByVal Width As Integer = 1, _
                   Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False)
        ' The fixed name and the trailing True go to the polyline base together with the caller's
        ' points, colour, style, width and flags.
        MyBase.New(Parent, "Revision cloud", Points, SegmentColor, LineStyle, Width, IsSystem, [ReadOnly], True)
        ' The parent is told about the new child only when FromDerivedClass is False, so Parent
        ' must be set in that case; a caller passing True gets no notification from this
        ' constructor.
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    ''' <summary>
    ''' Reports open only while InCreation is True, so the polyline under construction is not joined
    ''' back to its start; afterwards it is always closed, and the setter discards any value so
    ''' callers cannot reopen it.
    ''' </summary>
    Public Overrides Property Closed() As Boolean
        Get
            If InCreation Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            'Always closed
        End Set
    End Property

    ''' <summary>
    ''' Holds the property definition last read for the radius; being Nothing marks
    ''' _CashedMaxBorderArcRadius as stale, so clearing this field is how the setter and
    ''' UpdateCashedProperty force a reload.
    ''' </summary>
    Private _CashedMaxBorderArcRadiusPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedMaxBorderArcRadius As Integer

    Public Property MaxBorderArcRadius As Integer
        Get
            ' The value is read through the class property definition once and then served from
            ' the cache until the definition reference is cleared.
            If _CashedMaxBorderArcRadiusPropertyDefinition Is Nothing Then
                _CashedMaxBorderArcRadiusPropertyDefinition = [Class]("Max border arcs radius", True)
                _CashedMaxBorderArcRadius = CInt(_CashedMaxBorderArcRadiusPropertyDefinition.GetValue(Me, True))
            End If
            Return _CashedMaxBorderArcRadius
        End Get
        Set(ByVal value As Integer)
            ' The value is stored as text through the definition, then the cache is invalidated
            ' rather than updated, so the next read parses back whatever the definition actually
            ' kept.
            [Class]("Max border arcs radius", True).SetValue(Me, value.ToString(), True, False)
            _CashedMaxBorderArcRadiusPropertyDefinition = Nothing
        End Set
    End Property

    Private ReadOnly Property OuterDrawingPath As System.Drawing.Drawing2D.GraphicsPath
        Get
            If _OuterDrawingPath Is Nothing Then
                If _CashedDrawingPath IsNot Nothing Then
                    _CashedDrawingPath.Dispose()
                    _CashedDrawingPath = Nothing
                End If
            End If
            _CashedDrawingPath = GetDrawingPath()
            Return _OuterDrawingPath
        End Get
    End Property

    ''' <summary>
    ''' Builds the plain polygon path on first use and keeps it until ResetCashedValues disposes it;
    ''' callers clone it before changing it because the cached instance is shared by the draw
    ''' methods and HitTest.
    ''' </summary>
    Private ReadOnly Property ClipPath As System.Drawing.Drawing2D.GraphicsPath
        Get
            If _CashedClipPath Is Nothing Then
                _CashedClipPath = GetClipPath()
            End If
            Return _CashedClipPath
        End Get
    End Property

    Protected Overrides Function WasBornEarlierThanCurrentRevision(ByVal ContextualConfigurationTools As VeltaNoConfigurationTools) As Boolean
        ' With no revision entries the object counts as present in every revision.
        If _ValidFromRevision.Count = 0 Then
            Return True
        Else
            Do
                ' Compares by reference the current revision of this configuration with the entry
                ' stored under that configuration's ID, then moves up to the parent configuration;
                ' the Do...Loop Until form tests the starting configuration before checking for
                ' Nothing, and reaching the top of the chain without a match gives False.
                If ContextualConfigurationTools.CurrentRevision Is _ValidFromRevision(ContextualConfigurationTools.ID, -1) Then
                    Return True
                End If
                'Try the father configuration
                ContextualConfigurationTools = ContextualConfigurationTools.ConfigurationTools(ContextualConfigurationTools, False)
            Loop Until ContextualConfigurationTools Is Nothing
            Return False
        End If
    End Function

    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        ' Only a change to the exact definition used for the radius invalidates the cached radius;
        ' the base handles every other cached property first.
        If ReferencePropertyDefinition Is _CashedMaxBorderArcRadiusPropertyDefinition Then
            _CashedMaxBorderArcRadiusPropertyDefinition = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Calls the base path directly, bypassing the override below, so the clip is the bare polygon
    ''' without any bulges, always at zoom 1.
    ''' </summary>
    Private Function GetClipPath() As System.Drawing.Drawing2D.GraphicsPath
        'ZoomRatio is 1 to get the standard path
        Return MyBase.GetDrawingPath()
    End Function

    Protected Overrides Function GetDrawingPath(Optional ByVal ZoomRatio As Single = 1) As System.Drawing.Drawing2D.GraphicsPath
        ' While InCreation is True the plain polyline is returned, so the route being drawn shows
        ' without bulges.
        If InCreation Then
            Return MyBase.GetDrawingPath(ZoomRatio)
        End If

        Dim _baseRouteDrawingPath As System.Drawing.Drawing2D.GraphicsPath = MyBase.GetDrawingPath(ZoomRatio)
        Dim _routeWithBordersDrawingPath As New System.Drawing.Drawing2D.GraphicsPath
        Dim _lastEndCloudPoint As System.Drawing.PointF
        Dim _firstStartCloudPoint As System.Drawing.PointF
        Dim _atLeastOnePointAdded As Boolean = False
        ' Each base path point gets a full circle; from the second point on, bulges are added
        ' along the edge from the previous point, and the first point is kept for the closing
        ' edge.
        For _pathPointsCounter As Integer = 0 To _baseRouteDrawingPath.PathPoints.Count - 1
            Dim _currentPathPointF As System.Drawing.PointF = _baseRouteDrawingPath.PathPoints(_pathPointsCounter)
            If _pathPointsCounter = 0 Then
                _firstStartCloudPoint = _currentPathPointF
            End If
            'Add arcs to each point
            _routeWithBordersDrawingPath.AddArc(GetCloudCircleBound(_currentPathPointF), 0, 360)

            'Add lines between point
            If _atLeastOnePointAdded Then
                ' AddCirclesToLine appends to and returns the same path instance, so the
                ' reassignment keeps the reference valid even when nothing is added.
                _routeWithBordersDrawingPath = AddCirclesToLine(_routeWithBordersDrawingPath, _lastEndCloudPoint, _currentPathPointF)
            End If
            _lastEndCloudPoint = _currentPathPointF
            _atLeastOnePointAdded = True
        Next

        'Add cloud like circles to last point to the first
        _routeWithBordersDrawingPath = AddCirclesToLine(_routeWithBordersDrawingPath, _firstStartCloudPoint, _lastEndCloudPoint)

        ' The closing edge has been added from the first point toward the last; with an empty base
        ' path both points stay at the default (0,0), the equal-point check in AddCirclesToLine
        ' adds nothing and an empty path results. The base path is disposed because only its
        ' points were needed.
        _baseRouteDrawingPath.Dispose()

        Return _routeWithBordersDrawingPath
    End Function

    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        ' When the base reports False this object's paths are left alone and False is passed on;
        ' otherwise the cached outer and clip paths are disposed so the next access rebuilds them
        ' from the current points.
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then
            Return False
        Else
            If _OuterDrawingPath IsNot Nothing Then
                _OuterDrawingPath.Dispose()
                _OuterDrawingPath = Nothing
            End If
            If _CashedClipPath IsNot Nothing Then
                _CashedClipPath.Dispose()
                _CashedClipPath = Nothing
            End If
            Return True
        End If
    End Function

    Private Function AddCirclesToLine(ByVal CurrentGraphicsPath As System.Drawing.Drawing2D.GraphicsPath, ByVal Point1F As System.Drawing.PointF, ByVal Point2F As System.Drawing.PointF) As System.Drawing.Drawing2D.GraphicsPath
        'From http://www.codeproject.com/Articles/1226/Creating-and-Drawing-Cloud-Like-Figures-Using-GDI

        'Rounding conversions are ALWAYS important in pixel based graphics development!
        Dim _point1 As System.Drawing.Point = New System.Drawing.Point(CInt(Point1F.X), CInt(Point1F.Y))
        ' Both ends are rounded to whole pixels with CInt, which rounds halves to even, so two
        ' float points that round to the same pixel count as a zero-length edge and add nothing.
        Dim _point2 As System.Drawing.Point = New System.Drawing.Point(CInt(Point2F.X), CInt(Point2F.Y))
        'Deal with the non existing line
        If _point1.Equals(_point2) Then
            Return CurrentGraphicsPath
        End If

        ' Any exception in the layout or transforms leaves CurrentGraphicsPath as it was, so one
        ' edge can lose its bulges without stopping the whole cloud. For example R = 10 and length
        ' 25 give basic length 5 and count CInt(0.25) = 0; the radius division then becomes
        ' infinite, CInt overflows and the Catch leaves the edge without bulges.
        Try

            'Get the angle of the line
            'The rotate operation is paranoyaic, but because we don't know the internals of .net (wich could not provide the start angle at
            'the time we get the angle), we better think that Y go down
            Dim _currentLineAngle As Single = CSng(VeltaNoGraphicalObject.GetAngleBetweenLines(New System.Drawing.Point(_point1.X + 2000, _point1.Y), _point1, _point2, False))

            'Calculate the lenght of the line
            Dim _currentLineLenght As Integer = CInt(VeltaNoGraphicalObject.GetDistanceBetweenPoints(_point1, _point2))

            ' Segments which we will concave and make "between" circle bulges
            Dim _basicSegmentLineLenght As Integer = _currentLineLenght - 2 * MaxBorderArcRadius
            ' The edge is laid out along the positive X axis from the origin, leaving one radius
            ' free at each end for the vertex circles. Example with length 105 and R = 10: basic
            ' length 85, count CInt(85/20) = 4, bulge radius CInt(85/4/2) = CInt(10.625) = 11, and
            ' the loop below places circles with left edges at 10, 32, 54 and 76.
            Dim _betweenCircleSegmentsCount As Integer = CInt(_basicSegmentLineLenght / (2 * MaxBorderArcRadius))

            ' recalculate circle for used "line lenght" so all cirle's will fit
            Dim circleBulgeRadius As Integer = CInt(((_basicSegmentLineLenght / _betweenCircleSegmentsCount)) / 2)

            ' Create a special border path for the curve
            Dim _circlesPath As New System.Drawing.Drawing2D.GraphicsPath()

            ' Draw inpaint circles over joint segments
            ' Draw usual circles bounds with shift exact on circle radius
            Dim _isFirstCircleProcessed As Boolean = False
            ' Each rectangle's X is its left edge, so a circle spans from _xPosition to _xPosition
            ' plus its diameter and neighbouring circles touch; Y = -radius centres them on the
            ' axis.
            Dim _firstCircleCenterPosition As Integer = MaxBorderArcRadius
            Dim _lastCircleCenterPosition As Integer = MaxBorderArcRadius + _basicSegmentLineLenght
            Dim _circleIncrement As Integer = 2 * circleBulgeRadius
            For _xPosition As Integer = _firstCircleCenterPosition To _lastCircleCenterPosition Step _circleIncrement
                Dim circleJoinFrameToDraw As New System.Drawing.Rectangle
                circleJoinFrameToDraw.Width = 2 * circleBulgeRadius
                circleJoinFrameToDraw.Height = circleJoinFrameToDraw.Width
                circleJoinFrameToDraw.X = _xPosition
                circleJoinFrameToDraw.Y = -circleBulgeRadius
                _circlesPath.AddArc(circleJoinFrameToDraw, 0, 360)
            Next

            ' Rotate the path according to the line angle
            Dim rotate As New System.Drawing.Drawing2D.Matrix()
            ' Rotation happens about the origin while the circles still sit on the X axis, and
            ' only then is the path moved to _point1; swapping the two transforms would swing the
            ' already moved circles around the origin. The angle is measured from a horizontal
            ' reference ray through _point1.
            rotate.Rotate(_currentLineAngle)
            _circlesPath.Transform(rotate)
            rotate.Dispose()
            Dim translate As New System.Drawing.Drawing2D.Matrix()
            translate.Translate(_point1.X, _point1.Y)
            _circlesPath.Transform(translate)
            translate.Dispose()
            ' The bulges are appended as separate figures without connecting to the existing
            ' figure, so no extra line joins them to the vertex circles.
            CurrentGraphicsPath.AddPath(_circlesPath, False)
            _circlesPath.Dispose()
        Catch ex As Exception
            'Graphical exception, due to dealing with a not displayable path generated from the line
            'Ignore
        End Try
        Return CurrentGraphicsPath
    End Function

    Private Function GetCloudCircleBound(ByVal Coordinates As System.Drawing.PointF) As System.Drawing.Rectangle
        ' Returns the square bounding a circle of MaxBorderArcRadius centred on the rounded point;
        ' for example (15.6, 20.2) with radius 10 gives X 6, Y 10 and a 20 by 20 size.
        Dim radius As Integer = MaxBorderArcRadius
        Dim ellipseRandomGenerator As New System.Random()
        Dim ellipseBound As New System.Drawing.Rectangle
        ellipseBound.Width = 2 * radius
        ellipseBound.Height = ellipseBound.Width
        ellipseBound.X = CInt(Coordinates.X) - radius
        ellipseBound.Y = CInt(Coordinates.Y) - radius
        Return ellipseBound
    End Function

    Public Overrides Overloads Sub Draw(ByVal Context As ElviNo.VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As System.Drawing.Color, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1.0!, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing)

        ' While InCreation is True the base draws the plain polyline; otherwise the cloud is
        ' stroked with the polygon interior clipped out, so only the outer parts of the bulge and
        ' vertex circles remain visible.
        If InCreation Then
            MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
        Else
            'Root object is a graphical object that surely has a size
            Dim _contextRootObject As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)

            'If the object is not displayed, don't draw it
            If Displayed = False Then
                Exit Sub
            End If

            'If is the printing operation and the object is not printable, don't draw it
            If Printable = False AndAlso VeltaNoGlobalStuff.DrawForPrint Then
                Exit Sub
            End If


            'Define the smoothingMode
            GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias


            'Get the path from the inside
            Dim _clipPath As Drawing2D.GraphicsPath = CType(ClipPath.Clone(), Drawing2D.GraphicsPath)
            'Close it, because when .NET was outlining the path, it didn't close it again
            _clipPath.CloseFigure()
            ' Both cached paths are cloned so CloseFigure and the transforms below never change
            ' the instances shared with HitTest and the other draw methods.
            Dim _outerDrawingPath As Drawing2D.GraphicsPath = CType(DrawingPath.Clone(), Drawing2D.GraphicsPath)

            Dim _contextAngle As Integer = GetContextAngle(Context, False, False)
            Dim _contextPosition As Point = GetContextPosition(Context, False, 0)
            ' SourcePosition is added to the context position here and in HitTest, but not in
            ' DrawMouseOver or DrawSelected.
            _contextPosition.Offset(SourcePosition)
            Dim _scaleFactor As Single
            GetScaleFactors(Context, ZoomRatio, _scaleFactor, ConsiderScale)

            'Convert coordinates
            Dim _drawingOffset As New System.Drawing.Point(CInt(DrawingAreaOffSet.X / ZoomRatio), CInt(DrawingAreaOffSet.Y / ZoomRatio))
            ' The display offset is divided by ZoomRatio before transforming, e.g. an offset of
            ' (200, 100) at zoom 2 becomes (100, 50); both paths get identical scaling, rotation
            ' and translation so the clip stays aligned with the outline.
            Dim _contextOuterPath As System.Drawing.Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(_outerDrawingPath, _scaleFactor, ZoomRatio, _contextAngle, _contextPosition, _drawingOffset)
            Dim _contextClipPath As System.Drawing.Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(_clipPath, _scaleFactor, ZoomRatio, _contextAngle, _contextPosition, _drawingOffset)

            ' Adjust for margins, needed for correct exporting
            _contextOuterPath = GetPathOffSetted(_contextOuterPath, ZoomRatio * _contextRootObject.Scale(1.0F), MarginOffSet)
            ' The margin offset is scaled by zoom times the root object's scale, and both paths
            ' get the same shift.
            _contextClipPath = GetPathOffSetted(_contextClipPath, ZoomRatio * _contextRootObject.Scale(1.0F), MarginOffSet)

            'Define the clip path (where actually draw the rest of the object), always at actual zoom
            GraphicalDisplayGraphics.SetClip(_contextClipPath, Drawing2D.CombineMode.Exclude)
            ' With DrawLine False nothing is stroked, but the clip is still set and reset, so the
            ' Graphics ends in the same state either way.
            If DrawLine Then
                ' The pen comes from the object's indexer at the context scale times SourceScale.
                GraphicalDisplayGraphics.DrawPath(Me(_scaleFactor * SourceScale, Nothing), _contextOuterPath)
                _contextOuterPath.Dispose()
            End If
            GraphicalDisplayGraphics.ResetClip()
            _contextOuterPath.Dispose()
            _contextClipPath.Dispose()
        End If
    End Sub

    Public Overrides Overloads Sub DrawMouseOver(ByVal Context As ElviNo.VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal BrushForHighlight As SolidBrush = Nothing, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1.0!, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        'Root object is a graphical object that surely has a size
        Dim _contextRootObject As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)

        'Define the smoothingMode
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        'Get the path from the inside
        Dim _clipPath As Drawing2D.GraphicsPath = CType(ClipPath.Clone(), Drawing2D.GraphicsPath)
        'Close it, because when .NET was outlining the path, it didn't close it again
        _clipPath.CloseFigure()
        ' Unlike Draw, this method checks neither InCreation, Displayed nor Printable and does not
        ' add SourcePosition; it clones and transforms the same two cached paths and disposes all
        ' four paths at the end.
        Dim _outerDrawingPath As Drawing2D.GraphicsPath = CType(DrawingPath.Clone(), Drawing2D.GraphicsPath)

        Dim _contextAngle As Integer = GetContextAngle(Context, False, False)
        Dim _contextPosition As Point = GetContextPosition(Context, False, 0)
        Dim _scaleFactor As Single
        GetScaleFactors(Context, ZoomRatio, _scaleFactor, ConsiderScale)

        'Convert coordinates
        Dim _drawingOffset As New System.Drawing.Point(CInt(DrawingAreaOffSet.X / ZoomRatio), CInt(DrawingAreaOffSet.Y / ZoomRatio))
        GraphicalDisplayGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
        Dim _contextOuterPath As System.Drawing.Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(_outerDrawingPath, _scaleFactor, ZoomRatio, _contextAngle, _contextPosition, _drawingOffset)
        Dim _contextClipPath As System.Drawing.Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(_clipPath, _scaleFactor, ZoomRatio, _contextAngle, _contextPosition, _drawingOffset)

        ' Adjust for margins, needed for correct exporting
        _contextOuterPath = GetPathOffSetted(_contextOuterPath, ZoomRatio * _contextRootObject.Scale(1.0F), MarginOffSet)
        _contextClipPath = GetPathOffSetted(_contextClipPath, ZoomRatio * _contextRootObject.Scale(1.0F), MarginOffSet)


        'Define the clip path (where actually draw the rest of the object), always at actual zoom
        GraphicalDisplayGraphics.SetClip(_contextClipPath, Drawing2D.CombineMode.Exclude)


        ' A pen built here from BrushForHighlight is disposed after use, while the one from
        ' HighlightedPen is left undisposed because this method did not create it.
        Dim _highlightPen As Pen
        If BrushForHighlight Is Nothing Then
            _highlightPen = Me.HighlightedPen(ZoomRatio)
        Else
            ' The width comes from GetHighlightedPenWidth, given the line width and the zoom.
            _highlightPen = New Pen(BrushForHighlight, VeltaNoDrawingObject.GetHighlightedPenWidth(LineWidth, ZoomRatio))
        End If
        GraphicalDisplayGraphics.DrawPath(_highlightPen, _contextOuterPath)
        If BrushForHighlight IsNot Nothing Then
            _highlightPen.Dispose()
        End If
        _contextOuterPath.Dispose()
        GraphicalDisplayGraphics.ResetClip()
        _contextClipPath.Dispose()
        _clipPath.Dispose()
        _outerDrawingPath.Dispose()
    End Sub

    Public Overrides Sub DrawSelected(ByVal Context As ElviNo.VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal ForActiveView As Boolean, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1.0!, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)

        'Root object is a graphical object that surely has a size
        Dim _contextRootObject As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)

        'Don't draw selected a rubber band without construction points
        If ConstructionPoints.Count = 0 Then
            Exit Sub
        End If
        ' An object still being created is drawn selected only in the active view.
        If InCreation And ForActiveView = False Then
            Exit Sub
        End If

        'If the object is not displayed, don't draw it
        If Displayed = False Then
            Exit Sub
        End If

        Dim _contextAngle As Integer = GetContextAngle(Context, False, False)
        Dim _contextPosition As Point = GetContextPosition(Context, False, 0)


        'Get the path from the inside
        Dim _scaleFactor As Single
        GetScaleFactors(Context, ZoomRatio, _scaleFactor, ConsiderScale)

        'Convert coordinates
        Dim _drawingOffset As New System.Drawing.Point(CInt(DrawingAreaOffSet.X / ZoomRatio), CInt(DrawingAreaOffSet.Y / ZoomRatio))

        'Define the smoothingMode
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' Unlike Draw, fresh paths are built here instead of using the caches, and
        ' GetDrawingPath(1) yields the plain polyline while InCreation is True; the interior clip
        ' is applied only when InCreation is False.
        Dim _clipPath As Drawing2D.GraphicsPath = GetClipPath()
        'Close it, because when .NET was outlining the path, it didn't close it again
        _clipPath.CloseFigure()


        Dim _outerDrawingPath As System.Drawing.Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(GetDrawingPath(1), _scaleFactor, ZoomRatio, _contextAngle, _contextPosition, _drawingOffset)
        Dim _clipOuterPath As System.Drawing.Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(_clipPath, _scaleFactor, ZoomRatio, _contextAngle, _contextPosition, _drawingOffset)

        ' Adjust for margins, needed for correct exporting
        _outerDrawingPath = GetPathOffSetted(_outerDrawingPath, ZoomRatio * _contextRootObject.Scale(1.0F), MarginOffSet)
        _clipOuterPath = GetPathOffSetted(_clipOuterPath, ZoomRatio * _contextRootObject.Scale(1.0F), MarginOffSet)

        'Define the clip path (where actually draw the rest of the object), always at actual zoom
        If Not InCreation Then
            GraphicalDisplayGraphics.SetClip(_clipOuterPath, Drawing2D.CombineMode.Exclude)
        End If
        GraphicalDisplayGraphics.DrawPath(Me(ZoomRatio, Nothing), _outerDrawingPath)

        ' A background-coloured dashed pen is drawn over the solid outline; the {4, 2} pattern is
        ' in multiples of the pen width, so four-width background dashes alternate with two-width
        ' gaps where the solid line shows through.
        Dim _dashPen As New System.Drawing.Pen(BackColor, CInt(LineWidth * ZoomRatio))
        _dashPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash
        _dashPen.DashPattern = New Single() {4, 2}
        _dashPen.DashCap = Drawing2D.DashCap.Round
        GraphicalDisplayGraphics.DrawPath(_dashPen, _outerDrawingPath)
        _dashPen.Dispose()
        _outerDrawingPath.Dispose()
        _clipOuterPath.Dispose()
        GraphicalDisplayGraphics.ResetClip()

        'Draw selected the construction points
        If VeltaNoConstructionPoint.DrawObjectFromMovedConstructionPoint = False Then
            ' Construction points are drawn only when no construction point is being dragged and
            ' this object's parent is the root of the context; each one gets a context extended
            ' with itself.
            If ParentGraphicalElement Is _contextRootObject Then
                For Each _currentPoint As VeltaNoConstructionPoint In ConstructionPoints.List
                    'Construct a context only with the construction point
                    Dim _pointContext As New VeltaNoDictionary(Context)
                    _pointContext.Add(_currentPoint, "")
                    _currentPoint.DrawSelected(_pointContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, True, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
                Next

            End If
        End If

    End Sub

    Public Overrides Function HitTest(ByRef Context As ElviNo.VeltaNoDictionary, ByVal AbsoluteMousePosition As System.Drawing.Point, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal SelectedObjects As ElviNo.VeltaNoSelectedUIItemList, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SurfaceTest As Boolean = False, Optional ByVal SourceScale As Single = 1.0!, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As System.Drawing.Point = Nothing) As ElviNo.VeltaNoGraphicalElement
        ' The base decides whether the stroke was hit; only when it returns this object is the
        ' inner polygon tested.
        Dim _lineHitTest As VeltaNoGraphicalElement = MyBase.HitTest(Context, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, SurfaceTest, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)

        If _lineHitTest Is Me Then
            'Root object is a graphical object that surely has a size
            Dim _rootObject As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)

            'Get the path from the inside
            Dim _clipPath As Drawing2D.GraphicsPath = CType(ClipPath.Clone(), Drawing2D.GraphicsPath)
            Dim _contextAngle As Integer = GetContextAngle(Context, False, False)
            Dim _contextPosition As Point = GetContextPosition(Context, False, 0)
            _contextPosition.Offset(SourcePosition)
            Dim _scaleFactor As Single
            GetScaleFactors(Context, ZoomRatio, _scaleFactor, ConsiderScale)
            ' No display offset is applied because AbsoluteMousePosition is compared with the path
            ' directly; the clone is not closed here, and IsVisible treats open figures as closed
            ' when testing the fill.
            Dim _outerCloudPath As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(_clipPath, _scaleFactor, ZoomRatio, _contextAngle, _contextPosition, New Point(0, 0))
            'Adjust for margins, needed for correct exporting
            _outerCloudPath = GetPathOffSetted(_outerCloudPath, ZoomRatio * _rootObject.Scale(1.0F), MarginOffSet)
            Dim _isInside As Boolean = _outerCloudPath.IsVisible(AbsoluteMousePosition)
            _outerCloudPath.Dispose()
            _clipPath.Dispose()
            If _isInside Then
                'The click was on internal portion of the revision cloud, don't select it
                Return Nothing
            End If
        End If
        Return _lineHitTest
    End Function

    Public Overrides Function GetExportedObjects(ByVal GraphicalContext As ElviNo.VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As System.Collections.Generic.List(Of ElviNo.VeltaNoExportedObject) = Nothing) As System.Collections.Generic.List(Of ElviNo.VeltaNoExportedObject)
        ' A non-printable cloud adds nothing and returns the list it was given.
        If Printable = False Then
            Return AlreadyExportedObjects
        End If
        'Collect points
        Dim _exportedPoints As New System.Collections.Generic.List(Of System.Drawing.Point)
        Dim _previousCloudPoint As VeltaNoConstructionPoint = Nothing
        Dim _previousCloudCoordinate As Point
        Dim _firstCloudCoordinate As Point
        ' Each construction point's position is taken in a context made of GraphicalContext plus
        ' that point, and bulge centres are collected for every edge between consecutive points;
        ' with no construction points the closing call below gets two (0,0) points and adds
        ' nothing.
        For Each _currentConstructionPoint As ElviNo.VeltaNoConstructionPoint In ConstructionPoints.List
            Dim _pointContext As New VeltaNoDictionary(GraphicalContext)
            _pointContext.Add(_currentConstructionPoint, "")
            Dim _currentCloudCoordinate As Point = _currentConstructionPoint.GetContextPosition(_pointContext, False, 0)
            If _previousCloudPoint IsNot Nothing Then
                _exportedPoints.AddRange(GetMidPoints(_previousCloudCoordinate, _currentCloudCoordinate))

            Else
                _firstCloudCoordinate = _currentCloudCoordinate
            End If
            _previousCloudPoint = _currentConstructionPoint
            _previousCloudCoordinate = _currentCloudCoordinate
        Next

        ' The closing edge runs from the last point back to the first, so the exported list
        ' follows the outline all the way around.
        _exportedPoints.AddRange(GetMidPoints(_previousCloudCoordinate, _firstCloudCoordinate))
        ' Colour and width come from the pen at scale 1, so the export does not depend on the
        ' current zoom.
        AlreadyExportedObjects.Add(New VeltaNoExportedRevisionCloudObject(_exportedPoints, Me(1.0F, Nothing).Color, Me(1.0F, Nothing).Width, Me.LineStyle))
        Return AlreadyExportedObjects
    End Function

    ''' <summary>
    ''' Returns points at distances R, 3R, 5R and so on along the segment, R being
    ''' MaxBorderArcRadius, up to its length; e.g. (0,0) to (100,0) with R = 10 gives x = 10, 30,
    ''' 50, 70, 90. Offsets come from the unit-direction components rounded with CInt, and a segment
    ''' shorter than R gives no points.
    ''' </summary>
    Private Function GetMidPoints(ByVal StartPoint As Point, ByVal EndPoint As Point) As System.Collections.Generic.List(Of Point)
        Dim _result As New System.Collections.Generic.List(Of Point)
        Dim dxl As Integer = EndPoint.X - StartPoint.X
        Dim dyl As Integer = EndPoint.Y - StartPoint.Y
        Dim lineLength As Double = Math.Sqrt(Math.Pow(dxl, 2) + Math.Pow(dyl, 2))
        Dim scaleFactorX As Double = dxl / lineLength
        Dim scaleFactorY As Double = dyl / lineLength
        ' The counter is a Double so the bound can be the exact length; at zero length the
        ' direction factors are NaN, but the loop does not run while R is positive.
        For i As Double = MaxBorderArcRadius To lineLength Step MaxBorderArcRadius * 2
            Dim x As Integer = CInt(scaleFactorX * i)
            Dim y As Integer = CInt(scaleFactorY * i)
            _result.Add(New Point(StartPoint.X + x, StartPoint.Y + y))
        Next
        Return _result
    End Function


End Class
