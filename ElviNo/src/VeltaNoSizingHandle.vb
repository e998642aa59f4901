' Implements a round, draggable handle that a layout representation uses as a child to resize
' itself. It looks at its parent for a lower-left and a top-right handle. Both handle shapes are
' shared circles around the origin, built on first use, and every draw or hit test clones one
' before transforming it. Move turns the screen delta into model units, lets the base class move
' the point, then pushes the handle back so the two handles stay at least 100 units apart on each
' axis. The top-right handle stores an offset from the parent's natural area size, so its reads
' and its clamping writes both account for that size.
Imports System.Drawing.Drawing2D
Public Class VeltaNoSizingHandle
    Inherits VeltaNoConstructionPoint

    ''' <summary>
    ''' Passes True as the last argument to the base constructor, and raises the parent's
    ''' child-added event only when FromDerivedClass is False.
    ''' </summary>
    Sub New(ParentLayoutRepresentation As VeltaNoLayoutRepresentation, Optional ClassName As String = "Sizing handle", Optional X As Integer = 0, Optional Y As Integer = 0, Optional IsSystem As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional FromDerivedClass As Boolean = False)
        MyBase.New(ParentLayoutRepresentation, ClassName, X, Y, IsSystem, [ReadOnly], True)
        If Not FromDerivedClass Then Me.Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the parent is not a VeltaNoLayoutRepresentation, because TryCast yields
    ''' Nothing instead of throwing.
    ''' </summary>
    Public ReadOnly Property ParentLayoutRepresentation As VeltaNoLayoutRepresentation
        Get
            Return TryCast(Me.Parent, VeltaNoLayoutRepresentation)
        End Get
    End Property

    ''' <summary>
    ''' The highlighted circle has twice the diameter of the normal one, so the mouse-over drawing
    ''' is larger than the selected drawing.
    ''' </summary>
    Protected Overrides ReadOnly Property PertinentGraphicsPath(Optional ForHighlight As Boolean = False) As Drawing2D.GraphicsPath
        Get
            Select Case ForHighlight
                Case True
                    Return HighlightedSizingHandlePath
                Case Else
                    Return SizingHandlePath
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The circle is built once and shared by all handles, with diameter 20 and centre (0,0), from
    ''' a bounding box at (-10,-10). Callers clone it before transforming, so the shared instance
    ''' keeps its original geometry.
    ''' </summary>
    Public Shared ReadOnly Property SizingHandlePath As GraphicsPath
        Get
            If _SizingHandlePath Is Nothing Then
                Dim BoundingBox As New Rectangle
                BoundingBox.X = -10
                BoundingBox.Y = BoundingBox.X
                BoundingBox.Width = 20
                BoundingBox.Height = BoundingBox.Width
                _SizingHandlePath = New GraphicsPath
                _SizingHandlePath.AddArc(BoundingBox, 0, 360)
            End If
            Return _SizingHandlePath
        End Get
    End Property

    ''' <summary>
    ''' Same construction as SizingHandlePath, but the bounding box is (-20,-20) with size 40.
    ''' </summary>
    Public Shared ReadOnly Property HighlightedSizingHandlePath As GraphicsPath
        Get
            If _HighlightedSizingHandlePath Is Nothing Then
                Dim BoundingBox As New Rectangle
                BoundingBox.X = -20
                BoundingBox.Y = BoundingBox.X
                BoundingBox.Width = 40
                BoundingBox.Height = BoundingBox.Width
                _HighlightedSizingHandlePath = New GraphicsPath
                _HighlightedSizingHandlePath.AddArc(BoundingBox, 0, 360)
            End If
            Return _HighlightedSizingHandlePath
        End Get
    End Property

    ''' <summary>
    ''' For the top-right handle the stored value is an offset, and the getter adds the parent's
    ''' NaturalDisplayedArea size. For example, stored (10, 20) with a 300 x 200 area reads as (310,
    ''' 220). The setter stores the value unchanged, so writers must subtract the size themselves.
    ''' The getter also requires the parent to be a VeltaNoLayoutRepresentation.
    ''' </summary>
    Public Overrides Property StoredPosition As Point
        Get
            Select Case (Me.ParentLayoutRepresentation.TopRightSizingHandle Is Me)
                Case True
                    Dim AuxP = MyBase.StoredPosition
                    AuxP.Offset(New Point(Me.ParentLayoutRepresentation.NaturalDisplayedArea.Size.Width, Me.ParentLayoutRepresentation.NaturalDisplayedArea.Size.Height))
                    Return AuxP
                Case Else
                    Return MyBase.StoredPosition
            End Select
        End Get
        Set(value As Point)
            MyBase.StoredPosition = value
        End Set
    End Property

    Public Overrides Sub Move(Context As VeltaNoDictionary, InputRelativeDelta As Point, ZoomRatio As Single, SnapStatus As GridSnapStatuses, Optional MovedObjects As VeltaNoDictionary = Nothing, Optional ParentMove As Boolean = False, Optional MustRaiserefresh As Boolean = True)
        Dim Zoom = GetContextScale(Context)
        ' Divides the screen delta by the context scale to get model units. The implicit
        ' conversion to Integer rounds half to even, so a delta of (15, 7) at scale 2 becomes (8,
        ' 4).
        Dim RealDelta As New Point(InputRelativeDelta.X / Zoom, InputRelativeDelta.Y / Zoom)
        MyBase.Move(Context, RealDelta, ZoomRatio, SnapStatus, MovedObjects, ParentMove, MustRaiserefresh)
        ' Clamping needs both sibling handles, so a handle that is not parented by a layout
        ' representation is only moved.
        If Me.ParentLayoutRepresentation Is Nothing Then Exit Sub
        ' The comparisons use the StoredPosition getter, so the top-right handle is compared at
        ' its effective position (its offset plus the area size). The second check reads the
        ' position again after the first check may have changed it, and the untouched coordinate
        ' is kept from RelativeX or RelativeY.
        Select Case (Me.ParentLayoutRepresentation.LowerLeftSizingHandle Is Me)
            Case True
                ' For example, if the top-right handle reads (310, 220) and the lower-left handle
                ' is dragged to X 350, its X is set to 210.
                If StoredPosition.X >= Me.ParentLayoutRepresentation.TopRightSizingHandle.StoredPosition.X Then Me.StoredPosition = New Point(Me.ParentLayoutRepresentation.TopRightSizingHandle.StoredPosition.X - 100, RelativeY)
                If StoredPosition.Y >= Me.ParentLayoutRepresentation.TopRightSizingHandle.StoredPosition.Y Then Me.StoredPosition = New Point(RelativeX, Me.ParentLayoutRepresentation.TopRightSizingHandle.StoredPosition.Y - 100)
            ' Otherwise the handle is treated as the top-right one.
            Case Else
                ' The setter stores the value without change, so the area width is subtracted here
                ' to make the getter read exactly 100 past the lower-left X. For example, with the
                ' lower-left X at 50 and a width of 300, the stored X is -150 and it reads 150.
                If StoredPosition.X <= Me.ParentLayoutRepresentation.LowerLeftSizingHandle.StoredPosition.X Then Me.StoredPosition = New Point(Me.ParentLayoutRepresentation.LowerLeftSizingHandle.StoredPosition.X + 100 - Me.ParentLayoutRepresentation.NaturalDisplayedArea.Size.Width, RelativeY)
                If StoredPosition.Y <= Me.ParentLayoutRepresentation.LowerLeftSizingHandle.StoredPosition.Y Then Me.StoredPosition = New Point(RelativeX, Me.ParentLayoutRepresentation.LowerLeftSizingHandle.StoredPosition.Y + 100 - Me.ParentLayoutRepresentation.NaturalDisplayedArea.Size.Height)
        End Select
    End Sub

    Public Overrides Sub DrawSelected(Context As VeltaNoDictionary, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, BackColor As Color, ForActiveView As Boolean, Optional MouseDelta As Point = Nothing, Optional DrawParentGrouping As Boolean = True, Optional DrawConstructionPoints As Boolean = True, Optional ConsiderScale As Boolean = True, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing)
        ' The first context entry provides the UI scale factor used when the margin offset is
        ' applied.
        Dim UIAdditional As VeltaNoGraphicalElement = Context.List(0)
        ' The shared flag is raised while the parent object is redrawn from a context copy without
        ' this handle. A nested call made during that redraw with an empty mouse delta then skips
        ' drawing the parent again. The flag is cleared afterwards.
        Select Case Not VeltaNoConstructionPoint.ConstructionPointMouseDelta.IsEmpty Or Not VeltaNoConstructionPoint.DrawObjectFromMovedConstructionPoint
            Case True
                VeltaNoConstructionPoint.DrawObjectFromMovedConstructionPoint = True
                Dim AuxDictionary As New VeltaNoDictionary(Context)
                AuxDictionary.Remove(Me)
                Me.ParentGraphicalObject.DrawSelected(AuxDictionary, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, MouseDelta, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, , , , MarginOffSet)
                VeltaNoConstructionPoint.DrawObjectFromMovedConstructionPoint = False
        End Select
        ' Clones the shared circle so the transforms and Dispose below act on a private copy.
        Dim PathToApply As GraphicsPath = Me.PertinentGraphicsPath.Clone
        Dim Angle As Integer = Me.GetContextAngle(Context)
        Dim RelP As Point = Me.GetContextPosition(Context)
        Dim ScaleX As Single
        Me.GetScaleFactors(Context, ZoomRatio, ScaleX, ConsiderScale)
        ' Turns the screen mouse delta into model units. For example, (30, -12) at zoom 1.5 gives
        ' (20, -8).
        Dim deltaX As Integer = MouseDelta.X / ZoomRatio
        Dim deltaY As Integer = MouseDelta.Y / ZoomRatio
        Dim Delta As New Point(deltaX, deltaY)
        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim ReferencePath As GraphicsPath = Me.GetScaledAndTranslatedPath(PathToApply, 1.0F, ZoomRatio, Angle, RelP, Delta)
        ' The margin offset is scaled by the zoom times the UI element's scale at 1.0.
        ReferencePath = Me.GetPathOffSetted(ReferencePath, ZoomRatio * UIAdditional.Scale(1.0F), MarginOffSet)
        GraphicalDisplayGraphics.FillPath(Me.FillBrush(), ReferencePath)
        ReferencePath.Dispose()
        PathToApply.Dispose()
    End Sub

    ''' <summary>
    ''' Uses the same pipeline as DrawSelected, but with the larger highlight circle, the
    ''' drawing-area offset as the delta, and the highlight brush. It never redraws the parent.
    ''' </summary>
    Public Overrides Sub DrawMouseOver(Context As VeltaNoDictionary, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, BackColor As Color, Optional ConsiderScale As Boolean = True, Optional DrawingAreaOffSet As Point = Nothing, Optional BrushForHighlight As SolidBrush = Nothing, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing)
        Dim UIAdditional As VeltaNoGraphicalElement = Context.List(0)
        Dim PathToApply As GraphicsPath = Me.PertinentGraphicsPath(True).Clone
        Dim Angle As Integer = Me.GetContextAngle(Context)
        Dim RelP As Point = Me.GetContextPosition(Context)
        Dim ScaleX As Single
        Me.GetScaleFactors(Context, ZoomRatio, ScaleX, ConsiderScale)
        Dim deltaX As Integer = DrawingAreaOffSet.X / ZoomRatio
        Dim deltaY As Integer = DrawingAreaOffSet.Y / ZoomRatio
        Dim Delta As New Point(deltaX, deltaY)
        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim ReferencePath As GraphicsPath = Me.GetScaledAndTranslatedPath(PathToApply, 1.0F, ZoomRatio, Angle, RelP, Delta)
        ReferencePath = Me.GetPathOffSetted(ReferencePath, ZoomRatio * UIAdditional.Scale(1.0F), MarginOffSet)
        GraphicalDisplayGraphics.FillPath(Me.HighlightedBrush, ReferencePath)
        ReferencePath.Dispose()
        PathToApply.Dispose()
    End Sub

    ''' <summary>
    ''' Returns this handle when the point falls inside the tested path, otherwise Nothing. The
    ''' tested path is the non-highlight circle.
    ''' </summary>
    Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, AbsoluteMousePosition As Point, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, SelectedObjects As VeltaNoSelectedUIItemList, Optional ConsiderScale As Boolean = True, Optional SurfaceTest As Boolean = False, Optional SourceScale As Single = 1, Optional ShowEmptyAttributeNames As Boolean = False, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing) As VeltaNoGraphicalElement
        Dim UIAdditional As VeltaNoGraphicalElement = Context.List(0)
        Dim ReturnValue As VeltaNoConstructionPoint = Nothing
        Dim PathToApply As GraphicsPath = Me.PertinentGraphicsPath.Clone
        Dim Angle As Integer = Me.GetContextAngle(Context)
        Dim RelP As Point = Me.GetContextPosition(Context)
        ' Shifts the handle's context position by the caller's source position before the path is
        ' built.
        RelP.Offset(SourcePosition)
        Dim ScaleX As Single
        Me.GetScaleFactors(Context, ZoomRatio, ScaleX, ConsiderScale)
        Dim ReferencePath As GraphicsPath = Me.GetScaledAndTranslatedPath(PathToApply, 1.0F, ZoomRatio, Angle, RelP)
        ReferencePath = Me.GetPathOffSetted(ReferencePath, ZoomRatio * UIAdditional.Scale(1.0F), MarginOffSet)
        ' The visibility test uses the supplied Graphics, so that device's transform and page
        ' settings apply to the test.
        If PathToApply.IsVisible(AbsoluteMousePosition, GraphicalDisplayGraphics) Then ReturnValue = Me
        PathToApply.Dispose()
        Return ReturnValue
    End Function

End Class
