' Renders a connection on a GDI+ Graphics (its line with any crossing loops, sleeving, arrowhead,
' number text and wire text) and invalidates the cached paths, pens, brushes, flags and property
' definitions those drawings read. Each Draw method except DrawScaledArrow follows one pipeline.
' It clones or builds a template path in the connection's own coordinates, reads angle, position
' and scale from the context, and divides the screen offset by the zoom or scale to get drawing
' units. It then transforms through GetScaledAndTranslatedPath, shifts with GetPathOffSetted using
' the first context element's scale, and finally draws and disposes the path. The reset and update
' overrides drop these caches, disposing GDI objects before releasing them, and pass resets on to
' linked wires and harness branches.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Linq
Imports WW.Cad.Base

Partial Public Class VeltaNoConnection
    Inherits VeltaNoGraphicalBlock
    Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier

#Region "Drawing"
    ''' <summary>
    ''' Strokes the sleeving outline with a 1-pixel pen of the connection colour at every zoom.
    ''' SleevingPath is cloned, so the transforms only ever touch a copy and the stored template
    ''' keeps its coordinates.
    ''' </summary>
    Public Overloads Sub DrawSleeving(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, _
                          ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, _
                          Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, _
                          Optional ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, _
                          Optional ByVal SourceScale As Single = 1.0F, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        ' The first context element supplies the scale that GetPathOffSetted multiplies with the
        ' zoom for the margin shift.
        Dim TempObject As VeltaNoGraphicalElement = Context.List.Item(0)

        If Me.InCreation Then Exit Sub

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias


        Dim TemplatePath As GraphicsPath = Me.SleevingPath.Clone

        Dim ElementAngle As Integer = Me.GetContextAngle(Context, False, False)
        Dim ElementPosition As Point = Me.GetContextPosition(Context, False)
        Dim ScaleFactor As Single
        ' GetScaleFactors fills ScaleFactor ByRef from the context, the zoom and ConsiderScale.
        Me.GetScaleFactors(Context, ZoomRatio, ScaleFactor, ConsiderScale)


        ' CInt rounds halves to even, so an offset of 25 at zoom 2 gives 12.5, stored as 12.
        Dim DrawingAreaOffSetX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim DrawingAreaOffSetY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim DAOS As New Point(DrawingAreaOffSetX, DrawingAreaOffSetY)
        Dim ConnectionPath As GraphicsPath = Me.GetScaledAndTranslatedPath(TemplatePath, ScaleFactor, ZoomRatio, _
                                                                            ElementAngle, ElementPosition, DAOS)


        ConnectionPath = Me.GetPathOffSetted(ConnectionPath, ZoomRatio * TempObject.Scale(), MarginOffSet)

        ' Only the colour of ConnectionPen is reused; the fixed width 1 keeps the outline thin
        ' whatever the zoom, and the path is disposed right after drawing.
        Using Pen As New Pen(ConnectionPen(ZoomRatio).Color, 1)
            GraphicalDisplayGraphics.DrawPath(Pen, ConnectionPath)
            ConnectionPath.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Draws the arrowhead at Point1 by placing the arrow polyline template there, then filling it
    ''' and outlining it. It does nothing when there is no arrow polyline or HideArrow is set.
    ''' </summary>
    Private Sub DrawArrow(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, _
                          ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, _
                          Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, _
                          Optional ByVal ForThumbnail As Boolean = False, _
                          Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1.0F, Optional ByVal SourcePosition As Point = Nothing, _
                          Optional ByVal MarginOffSet As Point = Nothing)
        If ArrowPolyline Is Nothing Then Exit Sub
        If Me.HideArrow = True Then Exit Sub

        Dim TempObject As VeltaNoGraphicalElement = Context.List.Item(0)

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim TemplatePath As GraphicsPath = ArrowPolyline.ObjectPath(ArrowPolyline).Clone

        ' The arrow turns by the context angle plus ConnectionAngle(True), whereas the line itself
        ' uses only the context angle.
        Dim ElementAngle As Integer = Me.GetContextAngle(Context, False, False) + CInt(Me.ConnectionAngle(True))
        ' Point1 is added to a new dictionary built from Context, not to the caller's Context,
        ' before its position is resolved.
        Dim PointContext As New VeltaNoDictionary(Context)
        PointContext.Add(Point1, "")
        Dim ElementPosition As Point = Point1.GetContextPosition(PointContext, False)
        Dim ScaleFactor As Single
        Me.GetScaleFactors(Context, ZoomRatio, ScaleFactor, ConsiderScale)


        Dim DrawingAreaOffSetX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim DrawingAreaOffSetY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim DAOS As New Point(DrawingAreaOffSetX, DrawingAreaOffSetY)
        Dim ConnectionPolylinePath As GraphicsPath = Me.GetScaledAndTranslatedPath(TemplatePath, ScaleFactor, ZoomRatio, _
                                                                                   ElementAngle, ElementPosition, DAOS)

        ConnectionPolylinePath = Me.GetPathOffSetted(ConnectionPolylinePath, ZoomRatio * TempObject.Scale(), MarginOffSet)

        ' The fill comes first and DrawScaledArrow then strokes the outline over the fill edge
        ' with the zoom-scaled pen.
        GraphicalDisplayGraphics.FillPath(Me.ConnectionPen(1.0F).Brush, ConnectionPolylinePath)
        Me.DrawScaledArrow(GraphicalDisplayGraphics, ConnectionPolylinePath, Me.ConnectionPen(ZoomRatio))
        ConnectionPolylinePath.Dispose()
    End Sub

    ''' <summary>
    ''' Outlines a path as a closed polygon of straight segments between its points rounded to whole
    ''' pixels. A point whose rounded value equals the first point draws no segment but still starts
    ''' the next one, and a final segment closes back to the first point. For points (0,0), (10,5),
    ''' (0,10) it draws (0,0)-(10,5), (10,5)-(0,10) and then the closing (0,10)-(0,0).
    ''' </summary>
    Public Sub DrawScaledArrow(ByVal GraphicalDisplayGraphics As Graphics, ByVal PolylinePath As GraphicsPath, ByVal LinePen As Pen)
        ' An empty path returns here, before PathPoints(0) would be read.
        If PolylinePath.PathPoints.Count = 0 Then Exit Sub

        Dim FirstTempPoint As PointF = PolylinePath.PathPoints(0)
        Dim FirstPoint As Point = RoundPointFToPoint(FirstTempPoint)
        Dim LastPoint As Point
        ' LastPoint starts as (0,0), but the first iteration always matches FirstPoint and only
        ' sets LastPoint, so no segment starts from that default.
        For Each TempPoint As PointF In PolylinePath.PathData.Points
            Dim NewPoint As Point = RoundPointFToPoint(TempPoint)
            If Not FirstPoint.Equals(NewPoint) Then
                GraphicalDisplayGraphics.DrawLine(LinePen, LastPoint, NewPoint)
            End If
            LastPoint = NewPoint
        Next
        GraphicalDisplayGraphics.DrawLine(LinePen, LastPoint, FirstPoint)

    End Sub

    ''' <summary>
    ''' Draws the hover outline along the connection path with a highlight pen. Without
    ''' BrushForHighlight it uses HighlightedPen for this zoom and leaves it undisposed. With a
    ''' brush it creates a new pen of the width from GetHighlightedPenWidth and disposes it after
    ''' drawing.
    ''' </summary>
    Public Overrides Sub DrawMouseOver(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, _
                                   ByVal ZoomRatio As Single, ByVal BackColor As Color, Optional ByVal ConsiderScale As Boolean = True, _
                                   Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal BrushForHighlight As SolidBrush = Nothing, _
                                   Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1.0F, Optional ByVal SourcePosition As Point = Nothing, _
                                   Optional ByVal MarginOffSet As Point = Nothing)
        Dim TempObject As VeltaNoGraphicalElement = Context.List.Item(0)

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' A clone is transformed, so the stored ConnectionPath keeps its untransformed coordinates
        ' for later draws.
        Dim TemplatePath As GraphicsPath = Me.ConnectionPath.Clone

        Dim ElementAngle As Integer = Me.GetContextAngle(Context, False, False)
        Dim ElementPosition As Point = Me.GetContextPosition(Context, False)
        Dim ScaleFactor As Single
        Me.GetScaleFactors(Context, ZoomRatio, ScaleFactor, ConsiderScale)


        Dim DrawingAreaOffSetX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim DrawingAreaOffSetY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim DAOS As New Point(DrawingAreaOffSetX, DrawingAreaOffSetY)
        Dim ConnectionPath As GraphicsPath = Me.GetScaledAndTranslatedPath(TemplatePath, ScaleFactor, ZoomRatio, _
                                                                            ElementAngle, ElementPosition, DAOS)
        ConnectionPath = Me.GetPathOffSetted(ConnectionPath, ZoomRatio * TempObject.Scale(), MarginOffSet)

        Dim Pen As Pen
        If BrushForHighlight Is Nothing Then
            Pen = HighlightedPen(ZoomRatio)
        Else
            Pen = New Pen(BrushForHighlight, VeltaNoDrawingObject.GetHighlightedPenWidth(Me.Width, ZoomRatio))
        End If
        GraphicalDisplayGraphics.DrawPath(Pen, ConnectionPath)
        ConnectionPath.Dispose()
        ' Only the pen created above from BrushForHighlight is disposed; the pen returned by
        ' HighlightedPen is not disposed here.
        If Not BrushForHighlight Is Nothing Then
            Pen.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Draws the selection look in three steps. First, when asked, it draws the parent grouping
    ''' through DrawFromSelectedChild with the same arguments. Then it draws the connection line
    ''' built fresh by GetConnectionPath for this zoom, crossing loops included. Last, it draws a
    ''' dashed pen in the background colour over the same path, so the line shows only in the gaps.
    ''' </summary>
    Public Overrides Sub DrawSelected(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, _
                                      ByVal BackColor As Color, ByVal ForActiveView As Boolean, Optional ByVal DrawingAreaOffSet As Point = Nothing, _
                                      Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True, _
                                      Optional ByVal ConsiderScale As Boolean = True, _
                                      Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1.0F, Optional ByVal SourcePosition As Point = Nothing, _
                                      Optional ByVal MarginOffSet As Point = Nothing)
        Dim TempObject As VeltaNoGraphicalElement = Context.List.Item(0)

        If DrawParentGrouping = True Then
            If Not Me.ParentGraphicalGrouping Is Nothing Then Me.ParentGraphicalGrouping.DrawFromSelectedChild(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, DrawingAreaOffSet, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
        End If

        'No point has been defined yet :
        If ConstructionPoints.Count = 0 Then Exit Sub

        ' GetConnectionPath returns Nothing only without construction points, which the check
        ' above rules out; it applies the current mouse offsets, so a dragged end shows in place.
        Dim TemplatePath As GraphicsPath = Me.GetConnectionPath(ZoomRatio)

        Dim ElementAngle As Integer = Me.GetContextAngle(Context, False, False)
        Dim ElementPosition As Point = Me.GetContextPosition(Context, False)
        Dim ScaleFactor As Single
        Me.GetScaleFactors(Context, ZoomRatio, ScaleFactor, ConsiderScale)


        Dim DrawingAreaOffSetX As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim DrawingAreaOffSetY As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim DAOS As New Point(DrawingAreaOffSetX, DrawingAreaOffSetY)
        Dim ConnectionPath As GraphicsPath = Me.GetScaledAndTranslatedPath(TemplatePath, ScaleFactor, ZoomRatio, _
                                                                            ElementAngle, ElementPosition, DAOS)

        ConnectionPath = Me.GetPathOffSetted(ConnectionPath, ZoomRatio * TempObject.Scale(), MarginOffSet)

        GraphicalDisplayGraphics.DrawPath(Me.ConnectionPen(ZoomRatio), ConnectionPath)

        ' The width is Width times zoom passed through CInt, which rounds halves to even, so width
        ' 5 at zoom 0.5 gives 2.5, drawn as 2.
        Dim FakeArrowLinePen As New Pen(BackColor, CInt(Me.Width * ZoomRatio))

        FakeArrowLinePen.DashStyle = DashStyle.Dash
        ' GDI+ multiplies DashPattern entries by the pen width, so a 3-pixel pen gives 12-pixel
        ' dashes and 6-pixel gaps.
        FakeArrowLinePen.DashPattern = New Single() {4, 2} ' 4 units dash, 2 units space between dashes
        FakeArrowLinePen.DashCap = DashCap.Round

        GraphicalDisplayGraphics.DrawPath(FakeArrowLinePen, ConnectionPath)
        ConnectionPath.Dispose()
        FakeArrowLinePen.Dispose()

    End Sub

#Region "Text"
    ''' <summary>
    ''' Draws the connection number in two passes. First it fills a background box in the background
    ''' colour behind the text. Then it fills the text glyph path with the text brush. It returns
    ''' early when there is no text, when the shown value is blank or spaces, or when
    ''' HideConnectionNumber is set.
    ''' </summary>
    Private Sub DrawText(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, _
                              ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, _
                              Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal MarginOffSet As Point = Nothing)
        Dim TempObject As VeltaNoGraphicalElement = Context.List.Item(0)

        If ConnectionText Is Nothing Then Exit Sub
        If ConnectionText.Value(True).Trim = "" Then Exit Sub
        If HideConnectionNumber Then Exit Sub

        Dim textpath As New GraphicsPath
        ' The background box is DisplayedArea moved 50 units left and widened by
        ' cstWireCrossingLoopSpacing, so X=10 and Width=80 become X=-40 and 80 plus that constant.
        Dim textrectangle As Rectangle = Me.ConnectionText.DisplayedArea
        textrectangle.X -= 50
        textrectangle.Width += VeltaNoConnection.cstWireCrossingLoopSpacing
        textpath.AddRectangle(textrectangle)

        Dim ElementAngle As Integer = Me.GetCombinedAngles(Context, False)
        Dim commentangle As Integer = ElementAngle + CInt(TextAngle)
        ' The class's default property gives the anchor position for the first context element;
        ' ConnectionTextPosition is then added for the background box.
        Dim ElementPosition As Point = Me(TempObject, False, ConsiderScale)
        ElementPosition.Offset(ConnectionTextPosition)

        Dim ScaleX, ScaleY As Single
        ' With a parent and ConsiderScale, the parent's combined X and Y scales multiply the zoom:
        ' scales 2 and 1 at zoom 0.5 give ScaleX 1 and ScaleY 0.5.
        If ParentGraphicalElement IsNot Nothing And ConsiderScale Then
            ScaleX = ParentGraphicalElement.GetCombinedScalesEx(False) * ZoomRatio
            ScaleY = ParentGraphicalElement.GetCombinedScalesEx(True) * ZoomRatio
        Else
            ScaleX = ZoomRatio
            ScaleY = ZoomRatio
        End If

        ' Both components are divided by ScaleY, so an offset of (100, 60) with ScaleY 0.5 becomes
        ' (200, 120).
        Dim DrawingAreaOffSetX As Integer = CInt(DrawingAreaOffSet.X / ScaleY)
        Dim DrawingAreaOffSetY As Integer = CInt(DrawingAreaOffSet.Y / ScaleY)

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim DAOS As New Point(DrawingAreaOffSetX, DrawingAreaOffSetY)

        Dim backgroundpath As GraphicsPath = Me.GetScaledAndTranslatedPath(textpath, ScaleX, ScaleY, _
                                                                         commentangle, ElementPosition, DAOS)

        backgroundpath = Me.GetPathOffSetted(backgroundpath, ZoomRatio * TempObject.Scale(), MarginOffSet)
        ' A TextOffSet of 50 still paints the background box, while 51 or more draws the text with
        ' no box behind it.
        If TextOffSet <= 50 Then
            GraphicalDisplayGraphics.FillPath(Me.BackGroundBrush(BackColor), backgroundpath)
        End If
        backgroundpath.Dispose()


        ' The glyph path is translated by ConnectionTextPosition plus the converted offset,
        ' whereas the background used the offset alone.
        Dim TextPosition As Point
        TextPosition = New Point
        TextPosition.Offset(ConnectionTextPosition)
        TextPosition.Offset(DAOS)

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim templatepath As GraphicsPath = ConnectionText(False, False).Clone

        commentangle = ElementAngle + CInt(TextAngle)
        ' The text is pushed TextOffSet units along the local Y axis turned by the text angle, so
        ' the offset turns with the text at any angle.
        Dim TextOffSetPosition As Point = VeltaNoGraphicalElement.RotatePoint(New Point(0, TextOffSet), commentangle)

        ' The anchor is read again because ElementPosition was shifted by ConnectionTextPosition
        ' above; this time the rotated TextOffSet is added instead.
        ElementPosition = Me(TempObject, False, ConsiderScale)
        ElementPosition.Offset(TextOffSetPosition)


        backgroundpath = Me.GetScaledAndTranslatedPath(templatepath, ScaleX, ScaleY, _
                                                                            commentangle, ElementPosition, TextPosition)


        backgroundpath = Me.GetPathOffSetted(backgroundpath, ZoomRatio * TempObject.Scale(), MarginOffSet)
        GraphicalDisplayGraphics.FillPath(Me.ConnectionText.TextBrush, backgroundpath)
        backgroundpath.Dispose()

    End Sub
#End Region

#Region "WireText"
    ''' <summary>
    ''' Draws the cabling text of a connection that has associated wires and lies under a cable
    ''' representation block. It uses the transform steps of DrawText, but it paints no background
    ''' box and places the text at a fixed distance. It returns early when WireText is missing or
    ''' blank or HideCablingInfo is set.
    ''' </summary>
    Private Sub DrawWireText(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, _
                          ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, _
                          Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, _
                          Optional ByVal MarginOffSet As Point = Nothing)
        Dim TempObject As VeltaNoGraphicalElement = Context.List.Item(0)

        If Me.AssociatedWires().Count = 0 Then Exit Sub

        If Me.UnderCableRepresentationBlock Is Nothing Then Exit Sub

        If WireText Is Nothing Then Exit Sub
        If WireText.Value(True).Trim = "" Then Exit Sub
        If HideCablingInfo = True Then Exit Sub

        ' This fixed distance of 140 units is used instead of TextOffSet, so the text offset
        ' setting does not move the wire text.
        Dim RandomLength As Integer = 140
        Dim ElementAngle As Integer = Me.GetCombinedAngles(Context, False)
        Dim commentangle As Integer = ElementAngle + CInt(Me.ConnectionAngle(False))
        Dim ElementPosition As Point = Me(TempObject, False, ConsiderScale)
        ElementPosition.Offset(New Point(WireTextPosition.X, WireTextPosition.Y))

        Dim ScaleX, ScaleY As Single
        If ParentGraphicalElement IsNot Nothing And ConsiderScale Then
            ScaleX = ParentGraphicalElement.GetCombinedScalesEx(False) * ZoomRatio
            ScaleY = ParentGraphicalElement.GetCombinedScalesEx(True) * ZoomRatio
        Else
            ScaleX = ZoomRatio
            ScaleY = ZoomRatio
        End If

        Dim DrawingAreaOffSetX As Integer = CInt(DrawingAreaOffSet.X / ScaleY)
        Dim DrawingAreaOffSetY As Integer = CInt(DrawingAreaOffSet.Y / ScaleY)

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim DAOS As New Point(DrawingAreaOffSetX, DrawingAreaOffSetY)

        Dim TextPosition As Point
        TextPosition = New Point
        TextPosition.Offset(WireTextPosition)
        TextPosition.Offset(DAOS)

        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim templatepath As GraphicsPath = WireText(False, False).Clone

        ' The placement angle is the combined angle plus TextAngle, the same rule as in DrawText.
        commentangle = ElementAngle + CInt(TextAngle)
        ' The fixed distance is turned by the text angle, like TextOffSet in DrawText.
        Dim TextOffSetPosition As Point = VeltaNoGraphicalElement.RotatePoint(New Point(0, RandomLength), commentangle)

        ElementPosition = Me(TempObject, False, ConsiderScale)
        ElementPosition.Offset(TextOffSetPosition)
        Dim backgroundpath As GraphicsPath = Me.GetScaledAndTranslatedPath(templatepath, ScaleX, ScaleY, _
                                                                            commentangle, ElementPosition, TextPosition)

        backgroundpath = Me.GetPathOffSetted(backgroundpath, ZoomRatio * TempObject.Scale(), MarginOffSet)
        ' The fill uses the brush of ConnectionText when it exists, else that of WireText.
        GraphicalDisplayGraphics.FillPath(If(Me.ConnectionText, WireText).TextBrush, backgroundpath)
        backgroundpath.Dispose()


    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Clears the connection's caches: cached children, flags, property definitions, paths, brushes
    ''' and pens. If the base call returns False, nothing here is cleared and False is passed on.
    ''' Linked wires are reset as well, and the crossed-connection list and its evaluation flag are
    ''' cleared.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, _
                                                Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _CashedPoint1 = Nothing
        _CashedPrimaryLineSegment = Nothing
        _CashedConnectionPoints = Nothing
        ' A GraphicsPath holds a native GDI+ handle, so it is disposed before the reference is
        ' dropped; the brush, region and pens below follow the same rule.
        If Not _CashedConnectionPath Is Nothing Then
            _CashedConnectionPath.Dispose()
            _CashedConnectionPath = Nothing
        End If
        _ConnectionTextCashed = False
        _CashedConnectionTextPositionPropertyDefinition = Nothing
        _CashedBackGroundColor = Nothing
        If Not _CashedBackGroundBrush Is Nothing Then
            _CashedBackGroundBrush.Dispose()
            _CashedBackGroundBrush = Nothing
        End If
        If Not _CashedSelectionArea Is Nothing Then
            _CashedSelectionArea.Dispose()
            _CashedSelectionArea = Nothing
        End If
        _LengthCashed = False
        _ConnectionAngleCashed = False
        _TextAngleCashed = False
        _CashedConnectionDotSizePropertyDefinition = Nothing
        _AssociatedEquipotentialCashed = False
        _CashedAssociatedNetBranches = Nothing
        _CashedEquipotentialClass = Nothing
        _CashedEquipotentialClassPropertyDefinition = Nothing
        _CashedNetBranchClass = Nothing
        _CashedNetBranchClassPropertyDefinition = Nothing
        _ExtrenalWireCashed = False
        _CashedHideConnectionNumberPropertyDefinition = Nothing
        _CashedTextOffSetPropertyDefinition = Nothing
        _CashedHideCablingInfoPropertyDefinition = Nothing
        _ArrowPolylineCashed = False
        _CashedHideArrowPropertyDefinition = Nothing
        _IsCableConnectionCashed = False
        _CashedHideArrowPropertyDefinition = Nothing
        _CashedWidthPropertyDefinition = Nothing
        _CashedShowDottedWhenExternalPropertyDefinition = Nothing
        _CashedLineStylePropertyDefinition = Nothing
        If Not _CashedConnectionPen Is Nothing Then
            _CashedConnectionPen.Dispose()
            _CashedConnectionPen = Nothing
        End If
        If Not _CashedHighlightedPen Is Nothing Then
            _CashedHighlightedPen.Dispose()
            _CashedHighlightedPen = Nothing
        End If
        If Not _CashedExternalWireLinePen Is Nothing Then
            _CashedExternalWireLinePen.Dispose()
            _CashedExternalWireLinePen = Nothing
        End If
        _CashedAssociatedWires = Nothing
        _CashedireTextPositionPropertyDefinition = Nothing
        _WireTextCashed = False

        ' Each relational link whose other end is a VeltaNoWire resets that wire with
        ' ResetChildrenCash False and the same ByRef AlreadyResetObjects set.
        For Each TempLink As VeltaNoRelationalLink In _RelationalLinks.List
            Dim linkedharness As VeltaNoWire = TryCast(TempLink.GetLinkedObject(Me), VeltaNoWire)
            If Not linkedharness Is Nothing Then
                linkedharness.ResetCashedValues(False, AlreadyResetObjects)
            End If
        Next
        _CashedMinimalLenghtToShowNumberPropertyDefinition = Nothing
        _OrientationCashed = False
        If Not _CashedSleevingPath Is Nothing Then
            _CashedSleevingPath.Dispose()
            _CashedSleevingPath = Nothing
        End If
        _CashedOrthogonalPropertyDefinition = Nothing
        _CashedDefaultPartNumberPropertyDefinition = Nothing
        _CashedLinkedWires = Nothing
        ' The dictionary is emptied before being dropped, so any other holder of the same instance
        ' also sees it empty.
        If Not _CrossedConnections Is Nothing Then
            _CrossedConnections.Clear()
            _CrossedConnections = Nothing
        End If
        _ShouldEvaluateCrossingLoopsCached = False

        Return True
    End Function

    ''' <summary>
    ''' Unlike ResetCashedValues, this keeps the drawing and property caches and clears only the
    ''' linked-wire cache, and only after the base reset succeeds.
    ''' </summary>
    Public Overrides Function ResetCachedLinksAndObjects(Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCachedLinksAndObjects(AlreadyResetObjects) Then Return False

        'This methode is reseting all cashed properties that links the object to other objects
        'If location has moved, then his links will have changed and cash should be reset
        _CashedLinkedWires = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Drops only drawing-related caches: the connection path, background brush, selection area,
    ''' pens and sleeving path, and the length, angle, orientation and arrow flags. Of the property
    ''' definitions, only the text-position one is cleared. The connection text's graphical caches
    ''' are reset too. Each linked harness branch gets a full ResetCashedValues(False) without the
    ''' AlreadyResetObjects set.
    ''' </summary>
    Public Overrides Function ResetGraphicalCashes(Optional ByVal SkipParentReset As Boolean = False, _
                                                   Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) Then Return False
        If Not _CashedConnectionPath Is Nothing Then
            _CashedConnectionPath.Dispose()
            _CashedConnectionPath = Nothing
        End If
        If Not _CashedBackGroundBrush Is Nothing Then
            _CashedBackGroundBrush.Dispose()
            _CashedBackGroundBrush = Nothing
        End If
        If Not _CashedSelectionArea Is Nothing Then
            _CashedSelectionArea.Dispose()
            _CashedSelectionArea = Nothing
        End If
        _CashedConnectionTextPositionPropertyDefinition = Nothing
        _LengthCashed = False
        _ConnectionAngleCashed = False
        _TextAngleCashed = False
        _ArrowPolylineCashed = False
        If Not ConnectionText Is Nothing Then ConnectionText.ResetGraphicalCashes(True, AlreadyResetObjects)
        If Not _CashedConnectionPen Is Nothing Then
            _CashedConnectionPen.Dispose()
            _CashedConnectionPen = Nothing
        End If
        If Not _CashedHighlightedPen Is Nothing Then
            _CashedHighlightedPen.Dispose()
            _CashedHighlightedPen = Nothing
        End If
        If Not _CashedExternalWireLinePen Is Nothing Then
            _CashedExternalWireLinePen.Dispose()
            _CashedExternalWireLinePen = Nothing
        End If
        If Not _CashedSleevingPath Is Nothing Then
            _CashedSleevingPath.Dispose()
            _CashedSleevingPath = Nothing
        End If
        _OrientationCashed = False
        For Each TempLink As VeltaNoRelationalLink In _RelationalLinks.List
            Dim linkedbranch As VeltaNoHarnessBranch = TryCast(TempLink.GetLinkedObject(Me), VeltaNoHarnessBranch)
            If Not linkedbranch Is Nothing Then linkedbranch.ResetCashedValues(False)
        Next
        If Not _CrossedConnections Is Nothing Then
            _CrossedConnections.Clear()
            _CrossedConnections = Nothing
        End If
        ' AlreadyResetObjects is ByRef, so a caller that passed Nothing gets back a new empty set.
        If AlreadyResetObjects Is Nothing Then
            AlreadyResetObjects = New HashSet(Of String)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Any link added or removed clears the equipotential-cached flag, whatever kind of link it is.
    ''' </summary>
    Public Overrides Sub AddToLinkCash(ByVal LinkToAdd As VeltaNoRelationalLink)
        MyBase.AddToLinkCash(LinkToAdd)
        _AssociatedEquipotentialCashed = False
    End Sub

    Public Overrides Sub RemoveFromLinkCash(ByVal LinkToRemove As VeltaNoRelationalLink)
        MyBase.RemoveFromLinkCash(LinkToRemove)
        _AssociatedEquipotentialCashed = False
    End Sub

    ''' <summary>
    ''' Matching uses Is, so only the exact definition instance held in a cache field is cleared. An
    ''' equipotential-class change also drops the cached net branch class. A line-style change runs
    ''' the whole ResetCashedValues(False), which also disposes the pens and paths.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        If ReferencePropertyDefinition Is _CashedConnectionDotSizePropertyDefinition Then _CashedConnectionDotSizePropertyDefinition = Nothing
        If ReferencePropertyDefinition Is _CashedEquipotentialClassPropertyDefinition Then
            _CashedNetBranchClass = Nothing
            _CashedEquipotentialClassPropertyDefinition = Nothing
        End If
        If ReferencePropertyDefinition Is _CashedConnectionTextPositionPropertyDefinition Then _CashedConnectionTextPositionPropertyDefinition = Nothing
        If ReferencePropertyDefinition Is _CashedHideConnectionNumberPropertyDefinition Then _CashedHideConnectionNumberPropertyDefinition = Nothing
        If ReferencePropertyDefinition Is _CashedHideCablingInfoPropertyDefinition Then _CashedHideCablingInfoPropertyDefinition = Nothing
        If ReferencePropertyDefinition Is _CashedHideArrowPropertyDefinition Then _CashedHideArrowPropertyDefinition = Nothing
        If ReferencePropertyDefinition Is _CashedHideArrowPropertyDefinition Then _CashedHideArrowPropertyDefinition = Nothing
        If ReferencePropertyDefinition Is _CashedShowDottedWhenExternalPropertyDefinition Then _CashedShowDottedWhenExternalPropertyDefinition = Nothing
        If ReferencePropertyDefinition Is _CashedWidthPropertyDefinition Then _CashedWidthPropertyDefinition = Nothing
        If ReferencePropertyDefinition Is _CashedTextOffSetPropertyDefinition Then _CashedTextOffSetPropertyDefinition = Nothing
        If ReferencePropertyDefinition Is _CashedLineStylePropertyDefinition Then Me.ResetCashedValues(False)
        If ReferencePropertyDefinition Is _CashedDefaultPartNumberPropertyDefinition Then _CashedDefaultPartNumberPropertyDefinition = Nothing
    End Sub

    ''' <summary>
    ''' Updates child caches in place instead of rebuilding them. Any added line segment replaces
    ''' the primary segment, so the last one added wins. A connection point is added only when the
    ''' point dictionary already exists and holds no entry with its ID. A text object replaces the
    ''' cached text only when one is already cached, so a cache that is Nothing stays Nothing.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        Dim TempPrimaryLineSegment As VeltaNoLineSegmentObject = TryCast(AddedObject, VeltaNoLineSegmentObject)
        If Not TempPrimaryLineSegment Is Nothing Then
            _CashedPrimaryLineSegment = TempPrimaryLineSegment
        End If
        If Not _CashedConnectionPoints Is Nothing Then
            Dim ConnectionPoint As VeltaNoConnectionPoint = TryCast(AddedObject, VeltaNoConnectionPoint)
            If Not ConnectionPoint Is Nothing AndAlso Not _CashedConnectionPoints.ContainsKey(ConnectionPoint.ID) Then
                _CashedConnectionPoints.Add(ConnectionPoint, "")
            End If
        End If
        If Not _CashedConnectionText Is Nothing Then
            Dim ConnectionText As VeltaNoTextObject = TryCast(AddedObject, VeltaNoTextObject)
            If Not ConnectionText Is Nothing Then
                _CashedConnectionText = ConnectionText
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes only from existing caches: connection points leave the dictionary when their ID is
    ''' present, and the cached text is left unchanged.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        Dim TempPrimaryLineSegment As VeltaNoLineSegmentObject = TryCast(RemovedObject, VeltaNoLineSegmentObject)
        ' For an object that is not a segment, TryCast yields Nothing; this also matches an empty
        ' cache and simply sets it to Nothing again.
        If TempPrimaryLineSegment Is _CashedPrimaryLineSegment Then
            _CashedPrimaryLineSegment = Nothing
        End If
        If Not _CashedConnectionPoints Is Nothing Then
            Dim ConnectionPoint As VeltaNoConnectionPoint = TryCast(RemovedObject, VeltaNoConnectionPoint)
            If Not ConnectionPoint Is Nothing AndAlso _CashedConnectionPoints.ContainsKey(ConnectionPoint.ID) Then
                _CashedConnectionPoints.Remove(ConnectionPoint)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the connection line in its own coordinates from Position to Point1, or returns
    ''' Nothing when no construction point exists; the caller gets a new path. Crossing loops are
    ''' drawn only when the crossing display is not Linear, crossings exist and neither end has a
    ''' mouse offset, so a line being dragged is drawn straight.
    ''' </summary>
    Protected Function GetConnectionPath(Optional ZoomRatio As Single = 1) As GraphicsPath
        If ConstructionPoints.Count = 0 Then Return Nothing

        Dim TempPath As New GraphicsPath

        If Not Me.Environment(True).WireCrossingDisplay = VeltaNoEnvironment.WireCrossingDisplayTypes.Linear AndAlso Me.CrossedConnections.Count > 0 AndAlso Me.Position.GetMouseOffSetPoint(ZoomRatio).IsEmpty AndAlso Me.Point1.GetMouseOffSetPoint(ZoomRatio).IsEmpty Then
            Dim CurrentLength As New Point
            CurrentLength.Offset(Me.Position.GetMouseOffSetPoint(ZoomRatio))
            TempPath.StartFigure()
            ' The line runs along X from 0 to Length and is cut at each crossing. For key 100 and
            ' loop diameter 16, the segment ends at 92, the ShowLoop arc sits in a 16-unit square
            ' at (92,-8), and the next segment starts at 108. Keys are used in enumeration order,
            ' so each must lie beyond the previous one.
            For Each CrossingConnectionDefinition As KeyValuePair(Of Integer, VeltaNoConnection) In Me.CrossedConnections
                Dim CrossingLoopCenter As Integer = CrossingConnectionDefinition.Key
                Dim CrossingConnection As VeltaNoConnection = CrossingConnectionDefinition.Value
                Dim LoopDiameter As Integer = Me.Width + CrossingConnection.Width + VeltaNoConnection.cstWireCrossingLoopSpacing
                ' CInt rounds halves to even, so a diameter of 13 gives a half of 6 and a diameter
                ' of 15 gives 8.
                Dim EndLineLength As Integer = CrossingLoopCenter - CInt(LoopDiameter / 2)
                Dim LineEndPoint As New Point(EndLineLength, 0)
                TempPath.AddLine(CurrentLength, LineEndPoint)
                ' Starting a new figure after each piece keeps GDI+ from joining the end of one
                ' piece to the start of the next.
                TempPath.StartFigure()
                If Me.Environment(True).WireCrossingDisplay = VeltaNoEnvironment.WireCrossingDisplayTypes.ShowLoop Then
                    Dim OValRectangle As New Rectangle
                    OValRectangle.X = EndLineLength
                    OValRectangle.Y = 0 - CInt(LoopDiameter / 2)
                    OValRectangle.Width = LoopDiameter
                    OValRectangle.Height = OValRectangle.Width
                    Dim ArcAngle As Single = GetLoopStartAngle()
                    ' The half circle sweeps 180 degrees from GetLoopStartAngle, so the side of
                    ' the line it bulges to depends on orientation and symbol standard.
                    TempPath.AddArc(OValRectangle, ArcAngle, 180)
                    TempPath.StartFigure()
                End If
                Dim NewStartLineLength As Integer = CrossingLoopCenter + CInt(LoopDiameter / 2)
                CurrentLength = New Point(NewStartLineLength, 0)
                CurrentLength.Offset(Me.Position.GetMouseOffSetPoint(ZoomRatio))
            Next
            ' The last segment runs from just past the final loop to the full Length.
            Dim LineEndPoint2 As New Point(CInt(Me.Length), 0)
            TempPath.AddLine(CurrentLength, LineEndPoint2)
            'As the path has the same orientation of the element, we must rotate it back to have a normal, not-mirrored path
            Using RotationMatrix As New Drawing2D.Matrix
                RotationMatrix.Rotate(Me.Orientation(Me.TopLevelParentGraphicalElement))
                TempPath.Transform(RotationMatrix)
            End Using
        Else
            Dim CurrentLength As New Point
            CurrentLength.Offset(Me.Position.GetMouseOffSetPoint(ZoomRatio))
            ' In the straight case each end adds its own mouse offset, so while an end is dragged
            ' the line follows it.
            Dim LineEndPoint As Point = Me.Point1.StoredPosition
            LineEndPoint.Offset(Me.Point1.GetMouseOffSetPoint(ZoomRatio))
            TempPath.AddLine(CurrentLength, LineEndPoint)
        End If

        Return TempPath
    End Function

    ''' <summary>
    ''' Returns the orientation relative to the top-level parent object, less 90 degrees under the
    ''' IEC symbol standard: orientation 90 gives 0 under IEC and 90 otherwise, and with no library
    ''' nothing is subtracted.
    ''' </summary>
    Private Function GetLoopStartAngle() As Single
        Dim ReturnValue As Single = Me.Orientation(Me.TopLevelParentGraphicalObject)
        If Not Me.CurrentLibrary Is Nothing AndAlso Me.CurrentLibrary.SymbolStandard = VeltaNoLibrary.SymbolStandards.IEC Then
            ReturnValue -= 90
        End If
        Return ReturnValue
    End Function

End Class
