''' <summary>
''' What every graphical element answers for drawing, hit testing, positioning and snapping. The
''' element kinds (construction points, drawing objects, blocks, groupings, sheets, text, layouts)
''' each draw and position themselves, so these are implemented by each of them.
''' </summary>
Partial Public MustInherit Class VeltaNoGraphicalElement

#Region "Position"
    ''' <summary>
    ''' Position relative to the parent element, as stored in the data structure.
    ''' </summary>
    Public MustOverride Property StoredPosition As Point

    ''' <summary>
    ''' Position in the coordinates of RootGraphicalElement, after the scales and angles of every
    ''' element between the root and this element.
    ''' </summary>
    Default Public MustOverride ReadOnly Property DisplayedPosition(ByVal RootGraphicalElement As VeltaNoGraphicalElement, Optional ByVal NoRotation As Boolean = False, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0) As Point

    ''' <summary>
    ''' Position in the coordinates of the first element of GraphicalContext, the context running
    ''' from that root down to this element.
    ''' </summary>
    Public MustOverride ReadOnly Property GetContextPosition(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal SkipFirstAngle As Boolean = False, Optional ByVal InducedAngle As Integer = 0) As Point

    ''' <summary>
    ''' Position in the coordinates of RootGraphicalElement, as DisplayedPosition.
    ''' </summary>
    Public ReadOnly Property GetContextPosition(ByVal RootGraphicalElement As VeltaNoGraphicalElement, Optional ByVal NoRotation As Boolean = False, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0) As Point
        Get
            Return DisplayedPosition(RootGraphicalElement, NoRotation, ConsiderScale, SourceAngle)
        End Get
    End Property

    ''' <summary>Position in the coordinates of RootGraphicalElement, as DisplayedPosition.</summary>
    Public ReadOnly Property AbsolutePosition(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As Point
        Get
            Return DisplayedPosition(RootGraphicalElement, False, True, 0)
        End Get
    End Property

    ''' <summary>
    ''' Moves the element by InputRelativeDelta (drawing units of the context root).
    ''' </summary>
    Public MustOverride Overloads Sub Move(ByVal Context As VeltaNoDictionary, ByVal InputRelativeDelta As Point, ByVal ZoomRatio As Single, ByVal SnapStatus As GridSnapStatuses, Optional ByVal MovedObjects As VeltaNoDictionary = Nothing, Optional ByVal ParentMove As Boolean = False, Optional ByVal MustRaiserefresh As Boolean = True)

    ''' <summary>
    ''' Moves the element by InputRelativeDelta at ZoomRatio, without snapping (the delta is already
    ''' in place, e.g. an inserted object dropped where the mouse is).
    ''' </summary>
    Public Overloads Sub Move(ByVal Context As VeltaNoDictionary, ByVal InputRelativeDelta As Point, ByVal ZoomRatio As Single)
        Move(Context, InputRelativeDelta, ZoomRatio, GridSnapStatuses.NoSnap)
    End Sub

    ''' <summary>
    ''' Moves the element by InputRelativeDelta, given in the coordinates of RootGraphicalElement,
    ''' at zoom 1 and without snapping.
    ''' </summary>
    Public Overloads Sub Move(ByVal RootGraphicalElement As VeltaNoGraphicalElement, ByVal InputRelativeDelta As Point)
        Dim Context As New VeltaNoDictionary
        Context.Add(RootGraphicalElement, "")
        Move(Context, InputRelativeDelta, 1, GridSnapStatuses.NoSnap)
    End Sub

    ''' <summary>
    ''' SourcePosition snapped with SnapStatus in the element's natural context, with no mouse
    ''' offset.
    ''' </summary>
    Public Function GetPointSnappedToGrid(ByVal SourcePosition As Point, ByVal SnapStatus As GridSnapStatuses) As Point
        Return GetPointSnappedToGrid(SourcePosition, SnapStatus, GetNaturalGraphicalContext(), New Point(0, 0))
    End Function
#End Region

#Region "Area and paths"
    ''' <summary>The angles combined along Context, this element included.</summary>
    Public Function GetCombinedAngles(ByVal Context As VeltaNoDictionary) As Integer
        Return GetCombinedAngles(Context, False)
    End Function

    ''' <summary>
    ''' SourceGraphicsPath scaled by CurrentGraphicsScale, without rotation, then moved by
    ''' OffsetPoint * CurrentPositionningScale (the path itself is transformed and returned).
    ''' </summary>
    Public Function GetScaledAndTranslatedPath(ByVal SourceGraphicsPath As Drawing2D.GraphicsPath, ByVal CurrentGraphicsScale As Single, ByVal CurrentPositionningScale As Single, ByVal OffsetPoint As Point) As Drawing2D.GraphicsPath
        Return GetScaledAndTranslatedPath(SourceGraphicsPath, CurrentGraphicsScale, CurrentPositionningScale, 0, OffsetPoint)
    End Function

    ''' <summary>SourceGraphicsPath moved by the element's current display offset at zoom 1.</summary>
    Public Function GetPathOffSetted(ByVal SourceGraphicsPath As Drawing2D.GraphicsPath) As Drawing2D.GraphicsPath
        Return GetPathOffSetted(SourceGraphicsPath, 1, GetCurrentOffset(1))
    End Function

    ''' <summary>SourceGraphicsPath moved by the element's current display offset at ZoomRatio.</summary>
    Public Function GetPathOffSetted(ByVal SourceGraphicsPath As Drawing2D.GraphicsPath, ByVal ZoomRatio As Single) As Drawing2D.GraphicsPath
        Return GetPathOffSetted(SourceGraphicsPath, ZoomRatio, GetCurrentOffset(ZoomRatio))
    End Function

    ''' <summary>
    ''' Computes the area the element occupies; DisplayedArea caches it.
    ''' </summary>
    Protected MustOverride Function GetDisplayedArea() As Rectangle

    ''' <summary>
    ''' Outline of the element in the coordinates of RootGraphicalElement.
    ''' </summary>
    Public MustOverride ReadOnly Property ObjectPath(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As Drawing2D.GraphicsPath

    ''' <summary>
    ''' Builds the phantom path drawn while the element is moved, copied or created.
    ''' </summary>
    Public MustOverride Sub SetPositionedGraphicsPath(ByVal Purpose As VeltaNoPhantomDrawingObjects.Purposes)
#End Region

#Region "Drawing"
    Public MustOverride Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)

    Public MustOverride Sub DrawSelected(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal BackColor As Color, ByVal ForActiveView As Boolean, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)

    ''' <summary>Draws the element as hovered by the mouse.</summary>
    Public MustOverride Sub DrawMouseOver(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal BackColor As Color, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal BrushForHighlight As SolidBrush = Nothing, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)

    ''' <summary>Draws the element highlighted (found, linked or pointed at by another view).</summary>
    Public MustOverride Sub DrawHighlighted(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal BackColor As Color, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal BrushForHighlight As SolidBrush = Nothing, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
#End Region

#Region "Hit test"
    ''' <summary>
    ''' The element (this one or a sub-element) under AbsoluteMousePosition, or Nothing. On a hit of
    ''' a sub-element Context is extended down to it.
    ''' </summary>
    Public MustOverride Function HitTest(ByRef Context As VeltaNoDictionary, ByVal AbsoluteMousePosition As Point, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal SelectedObjects As VeltaNoSelectedUIItemList, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SurfaceTest As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing) As VeltaNoGraphicalElement

    ''' <summary>
    ''' Whether AbsoluteMousePosition (coordinates of the context root, zoom 1) falls on the element's
    ''' surface.
    ''' </summary>
    Public Function HitTest(ByRef Context As VeltaNoDictionary, ByVal AbsoluteMousePosition As Point) As VeltaNoGraphicalElement
        Return HitTest(Context, AbsoluteMousePosition, Nothing, 1, Nothing, True, True)
    End Function
#End Region

#Region "Snap axis"
    ''' <summary>The snap axes this element offers in GraphicalContext.</summary>
    Public MustOverride Function SetSnapAxis(ByVal GraphicalContext As VeltaNoDictionary) As List(Of VeltaNoSnapAxis)
    ''' <summary>Adds the snap axes of this element (and its children) to SnapAxisCollector.</summary>
    Public MustOverride Sub CollectSnapAxis(ByRef SnapAxisCollector As VeltaNoSnapAxisCollector, ByVal GraphicalContext As VeltaNoDictionary)
#End Region

End Class
