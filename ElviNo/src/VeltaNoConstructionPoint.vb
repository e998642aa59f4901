' Models a point attached to a parent graphical object, whose offset is kept in the "X" and "Y"
' properties of its class and is turned into displayed, context and rounded positions from the
' parent's position, scale and angle. When selected or hovered it is drawn as a filled circle
' built from a shared path, and HitTest checks the mouse against that same circle. Moving it
' rotates the screen delta into the parent's frame, snaps it to the grid and rewrites X and Y;
' when it is the parent's position point, the other points get the opposite delta. Class-wide
' shared fields hold the captured point, its mouse delta and a redraw flag, and Move, DrawSelected
' and GetMouseOffSetPoint all use them. Most values are cached, and ResetCashedValues,
' ResetGraphicalCashes and UpdateCashedProperty clear those caches when the position or the parent
' changes.
Imports System.Drawing.Drawing2D

''' <summary>
''' Most members below keep their result in a private field until a reset method clears it, so a new
''' cached field stays stale unless the reset methods also clear it.
''' </summary>
Public Class VeltaNoConstructionPoint
    Inherits VeltaNoGraphicalElement

#Region "Constructors"

    ''' <summary>
    ''' Hands the blank-creation flag straight to the base constructor; no position is written and
    ''' no parent is notified.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    ''' <summary>
    ''' Stores the initial offset through RelativeX and RelativeY, which write it as strings into
    ''' the class's X and Y properties; with the defaults the point sits at (0, 0) relative to its
    ''' parent.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, _
                   Optional ByVal ClassName As String = "Construction Point", _
                   Optional ByVal X As Integer = 0, _
                   Optional ByVal Y As Integer = 0, _
                   Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False)

        ' The fifth argument is fixed to True and the sixth to Nothing for points built here; only
        ' the class name, system and read-only flags come from the caller.
        MyBase.New(Parent, ClassName, IsSystem, [ReadOnly], True, Nothing)

        ' On a fresh instance no property definition is cached yet, so the setter's write
        ' condition holds and both coordinates are written even when they are 0.
        Me.RelativeX = X
        Me.RelativeY = Y

        If Not FromDerivedClass Then
            'If construction point is created in a derived class, do not add to ECAD list in parent
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Holds the last read of X and Y; an empty point means "not read yet", so a point stored at
    ''' (0, 0) is read again from the class properties on every access.
    ''' </summary>
    Private _CashedStoredPosition As Point = Nothing
    Public Overrides Property StoredPosition() As Point
        Get
            ' Any failure reading or converting X or Y makes the getter return an empty Point,
            ' that is (0, 0), and nothing is cached.
            Try
                If _CashedStoredPosition.IsEmpty Then
                    _CashedStoredPosition = _
                        New Point(CInt(Me.Class("X", True).GetValue(Me, True)), _
                                  CInt(Me.Class("Y", True).GetValue(Me, True)))
                End If
            Catch ex As Exception
                Return Nothing
            End Try
            Return _CashedStoredPosition
        End Get
        Set(value As Point)
            ' Compares the new coordinate as a string with the stored property value so that only
            ' a coordinate that really changes is written; each write clears both the rounded
            ' displayed position and this cache so the next read sees the new value.
            If Not value.X.ToString = Me.Class("X", True).GetValue(Me, True) Then
                Me.Class("X", True).SetValue(Me, value.X.ToString, True, False)
                Me._CashedRoundDisplayedPosition = Nothing
                _CashedStoredPosition = Nothing
            End If
            If Not value.Y.ToString = Me.Class("Y", True).GetValue(Me, True) Then
                Me.Class("Y", True).SetValue(Me, value.Y.ToString(), True, False)
                Me._CashedRoundDisplayedPosition = Nothing
                _CashedStoredPosition = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Displayed positions keyed only by the root element passed to DisplayedPosition; the reset
    ''' methods replace it with a new dictionary rather than clearing it in place.
    ''' </summary>
    Private _CashedDisplayedPositions As New Dictionary(Of VeltaNoGraphicalElement, Point)
    Default Public Overrides ReadOnly Property DisplayedPosition(ByVal RootGraphicalElement As VeltaNoGraphicalElement, _
                                                                 Optional ByVal NoRotation As Boolean = False, _
                                                                 Optional ByVal ConsiderScale As Boolean = True, _
                                                                 Optional ByVal SourceAngle As Integer = 0) As Point
        Get
            Try
                ' The cache key is only the root element, so only results computed with the
                ' default NoRotation, ConsiderScale and SourceAngle are stored and reused until the
                ' cache is rebuilt by a reset.
                If NoRotation = False AndAlso ConsiderScale AndAlso SourceAngle = 0 AndAlso _CashedDisplayedPositions.ContainsKey(RootGraphicalElement) Then
                    Return _CashedDisplayedPositions(RootGraphicalElement)
                End If
                Dim Result As Point
                ' The first entry of the parent's construction point list takes the parent's own
                ' default indexer value for the same arguments, with no offset or rotation of its
                ' own; every other point is placed relative to that parent point.
                If ParentGraphicalObject.ConstructionPoints.List(0) Is Me Then
                    Result = ParentGraphicalObject(RootGraphicalElement, NoRotation, ConsiderScale, SourceAngle)
                Else
                    Dim ParentPoint As Point = _
                        ParentGraphicalObject(RootGraphicalElement, NoRotation, ConsiderScale, SourceAngle)
                    ' The scale stays 1 when ConsiderScale is False, so the stored offset is then
                    ' used in raw units.
                    Dim PositionScale As Single = 1
                    If ConsiderScale Then
                        PositionScale = GetCombinedScales(False)
                    End If
                    ' SourceAngle is added on top of the point's combined angle, and both are
                    ' dropped when NoRotation is set.
                    Dim CombinedAngle As Integer = GetCombinedAngles(GetNaturalGraphicalContext(Nothing, Nothing), False) + SourceAngle
                    ' Worked example: parent point (100, 200), stored offset (10, 0) and combined
                    ' scale 2 give (20, 0), shifted to (120, 200) before rotation. Integer times
                    ' Single yields a Single, rounded back to Integer when the Point is built.
                    Dim ConstructionPosition As New Point(StoredPosition.X * PositionScale, StoredPosition.Y * PositionScale)
                    ConstructionPosition.Offset(ParentPoint)
                    If NoRotation Then
                        CombinedAngle = 0
                    End If
                    ' The offset point is already in absolute coordinates here, and ParentPoint
                    ' goes along with it to GetRotatedPointEx together with the final angle.
                    Result = GetRotatedPointEx(ParentPoint, ConstructionPosition, CombinedAngle)
                End If
                ' Add would throw on a duplicate key, but a cached root has already returned
                ' above, so each root is added once per cache lifetime; any exception ends in an
                ' empty Point that is not cached.
                If NoRotation = False AndAlso ConsiderScale AndAlso SourceAngle = 0 Then _CashedDisplayedPositions.Add(RootGraphicalElement, Result)
                Return Result
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>This feature is just a first try and may not be 100% safe - use with care. If construction points are calculations based upon other construction points, getting global position will not work.</summary>
    Public Overrides ReadOnly Property GetContextPosition(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal SkipFirstAngle As Boolean = False, Optional ByVal InducedAngle As Integer = 0) As System.Drawing.Point
        Get
            ' Results are cached per context signature in a base-class dictionary, so two contexts
            ' with the same signature share one stored position.
            Try
                If Me._CashedContextPosition.ContainsKey(GraphicalContext.Signature) Then
                    Return Me._CashedContextPosition(GraphicalContext.Signature)
                End If
                Dim Result As Point
                ' Works on a copy so that removing this point leaves the caller's context as it
                ' was.
                Dim TempContext As New VeltaNoDictionary(GraphicalContext)

                TempContext.Remove(Me)
                ' A position point hands the whole computation to its parent element, using the
                ' reduced context.
                Select Case Me.IsPosition
                    Case True
                        'Case of a construction point linked to a move que, compiled steps are added to the ECAD que of the construction point.
                        Result = Me.ParentGraphicalElement.GetContextPosition(TempContext)
                        Me._CashedContextPosition.Add(GraphicalContext.Signature, Result)
                        Return Result
                End Select
                ' With this point removed, the last remaining context entry is the element the
                ' offset is measured from.
                Dim ParentPoint As VeltaNoGraphicalElement = TempContext.List(TempContext.Count - 1)
                Dim CurrentPosition As Point = ParentPoint.GetContextPosition(TempContext)
                Dim Scale As Single = ParentPoint.GetContextScale(TempContext, False)
                ' Worked example: stored offset (10, 5) with a context scale of 2 becomes (20,
                ' 10); it is then turned about New Point, the origin, by the parent's angle and
                ' shifted by the parent's context position.
                Dim ScaledPosition As PointF = New PointF(Me.StoredPosition.X * Scale, Me.StoredPosition.Y * Scale)
                ' TryCast gives Nothing unless this instance is a VeltaNoConnectionPoint, so only
                ' connection points pass themselves to the parent's Angle.
                Dim RotatedPosition As Point = GetRotatedPointEx(New Point, ScaledPosition, ParentPoint.Angle(TryCast(Me, VeltaNoConnectionPoint)))
                RotatedPosition.Offset(CurrentPosition)
                Result = RotatedPosition
                Me._CashedContextPosition.Add(GraphicalContext.Signature, Result)
                Return Result
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayedArea() As Rectangle
        Get
            ' The area is a fixed 4 by 4 square around the point's own origin, from (-2, -2) to
            ' (2, 2), whatever the position or zoom; an empty rectangle marks it as not yet set.
            If Me._CashedDisplayedArea.IsEmpty Then
                Me._CashedDisplayedArea.X = -2
                Me._CashedDisplayedArea.Y = -2
                Me._CashedDisplayedArea.Width = 4
                Me._CashedDisplayedArea.Height = 4
            End If
            Return Me._CashedDisplayedArea
        End Get
    End Property

#Region "Legacy Position Properties"

    ''' <summary>
    ''' Caches the "X" property definition found through the class, together with the value read at
    ''' that moment in _CashedFixedRelativeX.
    ''' </summary>
    Private _CashedRelativeXPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Public Property RelativeX(Optional ByVal ZoomRatio As Single = 1, Optional ByVal NoRotation As Boolean = False) As Integer
        Get
            ' The getter reads the property only while no definition is cached; the setter clears
            ' the definition after writing, so the next get always reads the stored value again.
            If _CashedRelativeXPropertyDefinition Is Nothing Then
                _CashedRelativeXPropertyDefinition = Me.Class("X", True)
                _CashedFixedRelativeX = CInt(_CashedRelativeXPropertyDefinition.GetValue(Me, True))
            End If
            Return _CashedFixedRelativeX
        End Get
        Set(value As Integer)
            ' VB evaluates this as ((value = _CashedFixedRelativeX) = False) Or (no definition
            ' cached), so a write happens when the value changed or the cache is cold; Or
            ' evaluates both operands.
            If value = _CashedFixedRelativeX = False Or _CashedRelativeXPropertyDefinition Is Nothing Then  'to by pass bug problems when adding properties to a class (X property update is werid in kernel though does not alter ouput)
                _CashedRelativeXPropertyDefinition = Me.Class("X", True)
                _CashedRelativeXPropertyDefinition.SetValue(Me, value.ToString, True, False)
                Me._CashedRoundDisplayedPosition = Nothing
                _CashedRelativeXPropertyDefinition = Nothing
                ' When the parent is a dimension object, its caches and its children's are reset
                ' after X changes; RelativeY has no matching step.
                If TypeOf Me.Parent(False) Is VeltaNoDimensionObject Then
                    Me.Parent(False).ResetCashedValues(True)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Works like RelativeX but for the "Y" property, with one extra rule in the getter.
    ''' </summary>
    Private _CashedRelativeYPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Public Property RelativeY(Optional ByVal ZoomRatio As Single = 1, Optional ByVal NoRotation As Boolean = False) As Integer
        Get
            If _CashedRelativeYPropertyDefinition Is Nothing Then
                _CashedRelativeYPropertyDefinition = Me.Class("Y", True)
                _CashedFixedRelativeY = CInt(_CashedRelativeYPropertyDefinition.GetValue(Me, True))
                ' A point directly under a layout instance whose parent rail has child layouts
                ' always reports Y as 0, whatever is stored; the stored property itself is not
                ' changed.
                If Me.ParentLayoutInstance IsNot Nothing Then
                    If Me.ParentLayoutInstance.ParentRail IsNot Nothing AndAlso Me.ParentLayoutInstance.ParentRail.ChildrenLayouts.Count > 0 Then
                        _CashedFixedRelativeY = 0
                    End If
                End If
            End If
            Return _CashedFixedRelativeY
        End Get
        Set(value As Integer)
            ' Same write rule as RelativeX: write when the value differs from the cached Y or no
            ' definition is cached, then drop the definition so the next get reads it again.
            If value = _CashedFixedRelativeY = False Or _CashedRelativeYPropertyDefinition Is Nothing Then  'to by pass bug problems when adding properties to a class (X property update is werid in kernel though does not alter ouput)
                _CashedRelativeYPropertyDefinition = Me.Class("Y", True)
                _CashedRelativeYPropertyDefinition.SetValue(Me, value.ToString, True, False)
                Me._CashedRoundDisplayedPosition = Nothing
                _CashedRelativeYPropertyDefinition = Nothing
            End If
        End Set
    End Property

#End Region

#End Region

#Region "CashedValues"

    ''' <summary>
    ''' Shared by all instances: ConstructionPointPath builds it once, and both reset methods
    ''' dispose and clear it, so a reset on any point makes every point rebuild it on next use.
    ''' </summary>
    Private Shared _ConstructionPointPath As GraphicsPath = Nothing

#End Region

#Region "Methods"

#Region "Display"

    ''' <summary>
    ''' Both brushes are created together the first time _SelectableFillBrush is found empty, and
    ''' the reset methods dispose and clear both together.
    ''' </summary>
    Private _SelectableFillBrush As SolidBrush
    Private _CashedUnselectableFillBrush As SolidBrush
    ''' <summary>
    ''' Without a snap status, or without a parent element, the brush is opaque red; with snapping,
    ''' a parent angle that is not a multiple of 90 gives the half-transparent white brush, so 45
    ''' Mod 90 = 45 selects white while 180 Mod 90 = 0 keeps red.
    ''' </summary>
    Public ReadOnly Property FillBrush(Optional ByVal SnapStatus As GridSnapStatuses = GridSnapStatuses.None) As SolidBrush
        Get
            If _SelectableFillBrush Is Nothing Then
                ' Alpha 128 out of 255 is about half opacity.
                Dim CancelAlpha As Integer = 128
                Dim CancelBrushColor As Color = Color.FromArgb(CancelAlpha, Color.White.R, Color.White.G, Color.White.B)
                _CashedUnselectableFillBrush = New SolidBrush(CancelBrushColor)
                _SelectableFillBrush = New SolidBrush(Color.Red)
            End If
            Select Case True
                Case SnapStatus = GridSnapStatuses.None
                    Return _SelectableFillBrush
                Case ParentGraphicalElement Is Nothing
                    Return _SelectableFillBrush
                Case ParentGraphicalElement.Angle(Nothing) Mod 90 <> 0
                    Return _CashedUnselectableFillBrush
                Case Else
                    Return _SelectableFillBrush
            End Select
        End Get
    End Property

    Private _CashedHighlightedBrush As SolidBrush
    Protected ReadOnly Property HighlightedBrush() As SolidBrush
        Get
            ' Rebuilt when either cached brush is missing; reading FillBrush with its default
            ' SnapStatus recreates the fill brushes if needed and returns the red one, so the
            ' highlight is red at alpha 128.
            If Me._CashedHighlightedBrush Is Nothing Or Me._CashedUnselectableFillBrush Is Nothing Then
                Dim CancelAlpha As Integer = 128
                Dim HighlightedBrushColor As Color = Color.FromArgb(CancelAlpha, Me.FillBrush.Color.R, _
                                            Me.FillBrush.Color.G, _
                                            Me.FillBrush.Color.B)
                Me._CashedHighlightedBrush = New SolidBrush(HighlightedBrushColor)
            End If
            Return Me._CashedHighlightedBrush
        End Get
    End Property

    ''' <summary>
    ''' Returns this point when the mouse falls inside its 50-unit circle after scaling, rotation,
    ''' translation and margin offset as in DrawSelected, but with no mouse delta; otherwise
    ''' Nothing.
    ''' </summary>
    Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, ByVal AbsoluteMousePosition As Point, _
                                      ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, _
                                      ByVal ZoomRatio As Single, _
                                      ByVal SelectedObjects As VeltaNoSelectedUIItemList, _
                                      Optional ByVal ConsiderScale As Boolean = True, _
                                      Optional ByVal SurfaceTest As Boolean = False, _
                                      Optional ByVal SourceScale As Single = 1, _
                                      Optional ByVal ShowEmptyAttributeNames As Boolean = False, _
                                      Optional ByVal SourcePosition As Point = Nothing, _
                                      Optional ByVal MarginOffSet As Point = Nothing) As VeltaNoGraphicalElement

        ' The first context entry is the root, and its Scale(1) feeds the margin offset below.
        Dim ThisGraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        Dim Result As VeltaNoConstructionPoint = Nothing
        ' Works on a clone so the shared path is never transformed; the clone and the transformed
        ' path are both disposed before returning.
        Dim Path As GraphicsPath = ConstructionPointPath.Clone
        Dim GraphicalElementAngle As Integer = Me.GetContextAngle(Context, False, False)
        Dim GraphicalElementPosition As Point = Me.GetContextPosition(Context)
        ' SourcePosition shifts the tested circle; its default Nothing is (0, 0) and leaves the
        ' position unchanged.
        GraphicalElementPosition.Offset(SourcePosition)
        Dim GraphicalElementScale As Single
        Me.GetScaleFactors(Context, _
                           ZoomRatio, _
                           GraphicalElementScale, _
                           ConsiderScale)
        Dim DisplayZoomRatio As Single = ZoomRatio
        ' Below zoom 0.1 the circle grows as the zoom shrinks: ZoomRatio 0.05 gives 1 / (0.05 * 2)
        ' = 10, a path ten times larger; at 0.1 and above it keeps its size.
        If ZoomRatio < 0.1 Then
            DisplayZoomRatio = 1 / (ZoomRatio * 2)
            Using PathMatrix As New Matrix()
                PathMatrix.Scale(DisplayZoomRatio, DisplayZoomRatio)
                Path.Transform(PathMatrix)
            End Using
        End If
        Dim AbsolutePath As GraphicsPath = Me.GetScaledAndTranslatedPath(Path, _
                                                                            GraphicalElementScale, _
                                                                            ZoomRatio, _
                                                                            GraphicalElementAngle, _
                                                                            GraphicalElementPosition, _
                                                                            Nothing)
        AbsolutePath = Me.GetPathOffSetted(AbsolutePath, _
                                            ZoomRatio * ThisGraphicalElement.Scale(1), _
                                            MarginOffSet)

        ' IsVisible checks whether the mouse point lies inside the filled path.
        If AbsolutePath.IsVisible(AbsoluteMousePosition, GraphicalDisplayGraphics) Then
            Result = Me
        End If
        AbsolutePath.Dispose()
        Path.Dispose()
        Return Result
    End Function

    ''' <summary>
    ''' Shared across all instances: the point currently held by the mouse, which
    ''' GetMouseOffSetPoint uses to decide which point receives the drag delta.
    ''' </summary>
    Private Shared _MouseCapturedConstructionPoint As VeltaNoConstructionPoint = Nothing
    Shared Property MouseCapturedConstructionPoint As VeltaNoConstructionPoint
        Get
            Return _MouseCapturedConstructionPoint
        End Get
        Set(ByVal value As VeltaNoConstructionPoint)
            _MouseCapturedConstructionPoint = value
        End Set
    End Property

    ''' <summary>
    ''' Shared drag offset of the captured point; DrawSelected treats a non-empty value as a drag in
    ''' progress, and Move clears it unless told to keep it.
    ''' </summary>
    Private Shared _ConstructionPointMouseDelta As Point
    Shared Property ConstructionPointMouseDelta() As Point
        Get
            Return _ConstructionPointMouseDelta
        End Get
        Set(ByVal value As Point)
            _ConstructionPointMouseDelta = value
        End Set
    End Property

#Region "ParentRelated Properties"

    ''' <summary>
    ''' Each parent accessor caches a TryCast of Parent(False) together with a separate flag, so a
    ''' Nothing result (a parent of another type) is cached too instead of being computed again on
    ''' every call.
    ''' </summary>
    Private _CashedParentDrawingObject As VeltaNoDrawingObject = Nothing
    Private _ParentDrawingObjectCashed As Boolean = False
    Public ReadOnly Property ParentDrawingObject() As VeltaNoDrawingObject
        Get
            If _ParentDrawingObjectCashed = False Then
                Me._CashedParentDrawingObject = TryCast(Me.Parent(False), VeltaNoDrawingObject)
                Me._ParentDrawingObjectCashed = True
            End If
            Return Me._CashedParentDrawingObject
        End Get
    End Property

    ''' <summary>
    ''' Same flag-based caching, for a connection parent.
    ''' </summary>
    Private _CashedParentConnectionObject As VeltaNoConnection = Nothing
    Private _ParentConnectionObjectCashed As Boolean = False
    Public ReadOnly Property ParentConnectionObject() As VeltaNoConnection
        Get
            If _ParentConnectionObjectCashed = False Then
                Me._CashedParentConnectionObject = TryCast(Me.Parent(False), VeltaNoConnection)
                Me._ParentConnectionObjectCashed = True
            End If
            Return Me._CashedParentConnectionObject
        End Get
    End Property

    ''' <summary>
    ''' Same flag-based caching, for a cable indicator parent.
    ''' </summary>
    Private _CashedParentCableIndicator As VeltaNoCableIndicator = Nothing
    Private _ParentCableIndicatorCashed As Boolean = False
    Public ReadOnly Property ParentCableIndicator() As VeltaNoCableIndicator
        Get
            If _ParentCableIndicatorCashed = False Then
                Me._CashedParentCableIndicator = TryCast(Me.Parent(False), VeltaNoCableIndicator)
                Me._ParentCableIndicatorCashed = True
            End If
            Return Me._CashedParentCableIndicator
        End Get
    End Property

    ''' <summary>
    ''' Same flag-based caching, for an association block parent.
    ''' </summary>
    Private _CashedParentAssociationBlock As VeltaNoAssociationBlock = Nothing
    Private _ParentAssociationBlockCashed As Boolean = False
    Public ReadOnly Property ParentAssociationBlock() As VeltaNoAssociationBlock
        Get
            If _ParentAssociationBlockCashed = False Then
                Me._CashedParentAssociationBlock = TryCast(Me.Parent(False), VeltaNoAssociationBlock)
                Me._ParentAssociationBlockCashed = True
            End If
            Return Me._CashedParentAssociationBlock
        End Get
    End Property

#End Region

    ''' <summary>
    ''' True for a point with no parent graphical object, or when the parent's Position is this very
    ''' point; a ReferenceGraphicalObject other than the parent gives False.
    ''' </summary>
    Public ReadOnly Property IsPosition(Optional ByVal ReferenceGraphicalObject As VeltaNoGraphicalObject = Nothing) As Boolean
        Get
            If ParentGraphicalObject Is Nothing Then
                'Case when construction point is cut from the work object
                Return True
            End If
            ' Read as (ReferenceGraphicalObject Is ParentGraphicalObject) = False, because Is and
            ' = share precedence and bind left to right.
            If ReferenceGraphicalObject IsNot Nothing _
                AndAlso ReferenceGraphicalObject Is Me.ParentGraphicalObject = False Then
                Return False
            End If
            ' Another point of the same drawing object holding the parent's Position makes this
            ' one a non-position point; when Position is this point, IsSibbling is False and the
            ' check below decides.
            If Me.IsSibbling(Me.ParentGraphicalObject.Position) Then
                Return False
            End If
            If Me.ParentGraphicalObject.Position Is Me Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' True only for a different point that belongs to the same parent drawing object, matched by
    ''' ID among its construction points; always False when the parent is not a drawing object. And
    ''' evaluates both operands.
    ''' </summary>
    Public ReadOnly Property IsSibbling(ByVal SourceConstructionPoint As VeltaNoConstructionPoint) As Boolean
        Get
            If Me.ParentDrawingObject Is Nothing Then
                Return False
            End If
            If ParentDrawingObject.ConstructionPoints.ContainsKey(SourceConstructionPoint.ID) = True _
                And SourceConstructionPoint Is Me = False Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The first Move overload sets this for the length of one inner Move call and then puts it
    ''' back to True, so by default a move clears the shared mouse delta.
    ''' </summary>
    Private _MustResetConstructionPointMouseDeltaAfterMove As Boolean = True
    Private Property MustResetConstructionPointMouseDeltaAfterMove As Boolean
        Get
            Return Me._MustResetConstructionPointMouseDeltaAfterMove
        End Get
        Set(value As Boolean)
            Me._MustResetConstructionPointMouseDeltaAfterMove = value
        End Set
    End Property

    ''' <summary>
    ''' A circle 50 units across centered on (0, 0), drawn as a full 360-degree arc inside the
    ''' square from (-25, -25) to (25, 25).
    ''' </summary>
    Public Shared ReadOnly Property ConstructionPointPath() As GraphicsPath
        Get
            If _ConstructionPointPath Is Nothing Then
                Dim Bounds As New Rectangle()
                Bounds.X = -25
                Bounds.Y = Bounds.X
                Bounds.Width = 50
                Bounds.Height = Bounds.Width
                _ConstructionPointPath = New GraphicsPath()
                _ConstructionPointPath.AddArc(Bounds, 0, 360)
            End If
            Return _ConstructionPointPath
        End Get
    End Property

    Private Shared _HighlightedConstructionPointPath As GraphicsPath = Nothing
    ''' <summary>
    ''' The same shape four times larger, 200 units across, from (-100, -100) to (100, 100);
    ''' DrawMouseOver reaches it through PertinentGraphicsPath.
    ''' </summary>
    Public Shared ReadOnly Property HighlightedConstructionPointPath() As GraphicsPath
        Get
            If _HighlightedConstructionPointPath Is Nothing Then
                Dim Bounds As New Rectangle()
                Bounds.X = -100
                Bounds.Y = Bounds.X
                Bounds.Width = 200
                Bounds.Height = Bounds.Width
                _HighlightedConstructionPointPath = New GraphicsPath()
                _HighlightedConstructionPointPath.AddArc(Bounds, 0, 360)
            End If
            Return _HighlightedConstructionPointPath
        End Get
    End Property

    ''' <summary>
    ''' Returns the shared path object itself, not a copy, so a caller that transforms or disposes
    ''' it changes it for every construction point; the drawing code here clones it first.
    ''' </summary>
    Public Overrides ReadOnly Property ObjectPath(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As System.Drawing.Drawing2D.GraphicsPath
        Get
            Return ConstructionPointPath
        End Get
    End Property

    ''' <summary>
    ''' The displayed position divided by 10; the Point constructor rounds each Double quotient, so
    ''' (123, 456) becomes (12, 46). It stays cached until a reset or an X/Y write clears it,
    ''' whichever root later calls pass.
    ''' </summary>
    Private _CashedRoundDisplayedPosition As Point
    Public ReadOnly Property RoundDisplayedPosition(ByVal RootGraphicalElement As VeltaNoGraphicalElement, _
                                                    Optional ByVal ConsiderScale As Boolean = True) As Point
        Get
            If Me._CashedRoundDisplayedPosition.IsEmpty Then
                ' The empty second argument keeps NoRotation at its default False.
                Dim Temp As Point = Me.DisplayedPosition(RootGraphicalElement, , ConsiderScale)
                Me._CashedRoundDisplayedPosition = _
                    New Point(Temp.X / 10, Temp.Y / 10)
            End If
            Return Me._CashedRoundDisplayedPosition

        End Get
    End Property

    ''' <summary>
    ''' A cached sort key built from RoundDisplayedPosition; like that value, it ignores the root
    ''' passed on later calls.
    ''' </summary>
    Private _CashedIndex As String
    ''' <summary>Returns the displayed graphical element index based on the top parent graphical element width, height and displayed position.</summary>
    ''' <remarks>The higher the top left level, the smaller it is.</remarks>
    Public ReadOnly Property Index(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As String
        Get
            Try
                If Me._CashedIndex Is Nothing Then
                    ' Worked example: a top-level area 4200 wide and 2970 high pads both parts to
                    ' 4 digits; a rounded position (35, 120) gives X "0035" and Y 2970 - 120 =
                    ' 2850. Top-down numbering joins them as "00352850", and any other orientation
                    ' as "28500035"; the rung value is then put in front.
                    Dim TopLevelGraphicalElementArea As Rectangle = Me.TopLevelParentGraphicalElement.DisplayedArea
                    Dim WidthLength As Integer = TopLevelGraphicalElementArea.Width.ToString.Length
                    Dim HeightLength As Integer = TopLevelGraphicalElementArea.Height.ToString.Length
                    Dim IndexX As String = Me.RoundDisplayedPosition(RootGraphicalElement).X.ToString()
                    ' Subtracting from the height makes the Y part grow as the point moves up,
                    ' toward smaller Y.
                    Dim IndexY As String = (TopLevelGraphicalElementArea.Height - Me.RoundDisplayedPosition(RootGraphicalElement).Y).ToString()
                    ' Padding stops at zero, so a value with more digits than the area size is
                    ' kept whole and its key is longer than its neighbours'.
                    Dim PadXLength As Integer = (WidthLength - IndexX.Length)
                    If PadXLength < 0 Then PadXLength = 0
                    Dim PadYLength As Integer = (HeightLength - IndexY.Length)
                    If PadYLength < 0 Then PadYLength = 0
                    Dim PaddedXIndex As String = New String("0"c, PadXLength) + IndexX
                    Dim PaddedYIndex As String = New String("0"c, PadYLength) + IndexY
                    If Me.Environment(True).NumberingOrientationInSheets = VeltaNoEnvironment.NumberingOrientationsPerPage.TopDownThenLeftToRight Then
                        Me._CashedIndex = PaddedXIndex + PaddedYIndex
                    Else
                        Me._CashedIndex = PaddedYIndex + PaddedXIndex
                    End If
                    Me._CashedIndex = Me.GerRungNumberIndexValue + Me._CashedIndex
                End If
            Catch ex As Exception
                ' Any failure leaves the index as "0", and that value is cached.
                Me._CashedIndex = "0"
            End Try
            Return Me._CashedIndex
        End Get
    End Property

    ''' <summary>
    ''' The TryCast gives Nothing unless the parent is a layout instance, and unlike the flag-based
    ''' accessors above the result is not cached.
    ''' </summary>
    Public ReadOnly Property ParentLayoutInstance As VeltaNoLayoutInstance
        Get
            Return TryCast(Me.Parent(False), VeltaNoLayoutInstance)
        End Get
    End Property

    ''' <summary>
    ''' Same uncached TryCast, for a stretchable layout parent.
    ''' </summary>
    Public ReadOnly Property ParentStretchableLayoutInstance As VeltaNoStretchableLayoutInstance
        Get
            Return TryCast(Me.Parent(False), VeltaNoStretchableLayoutInstance)
        End Get
    End Property

    ''' <summary>
    ''' Shared flag raised by DrawSelected while it redraws the parent of a dragged point, so nested
    ''' DrawSelected calls skip that redraw.
    ''' </summary>
    Public Shared Property DrawObjectFromMovedConstructionPoint As Boolean = False

    ''' <summary>
    ''' Derived classes may override this; this version picks the 200-unit highlight circle or the
    ''' 50-unit normal one.
    ''' </summary>
    Protected Overridable ReadOnly Property PertinentGraphicsPath(Optional ByVal ForHighlight As Boolean = False) As GraphicsPath
        Get
            Select Case ForHighlight
                Case True
                    Return Me.HighlightedConstructionPointPath
            End Select
            Return Me.ConstructionPointPath
        End Get
    End Property

    ''' <summary>
    ''' ContourPath is a rectangle built from DisplayedArea, so this returns that same square, (-2,
    ''' -2, 4, 4), with its float bounds converted back to integers.
    ''' </summary>
    Protected Overrides Function GetDisplayedArea() As System.Drawing.Rectangle
        Dim Bounds As RectangleF = Me.ContourPath.GetBounds()
        Dim Result As Rectangle = _
            New Rectangle(Bounds.Location.X, Bounds.Location.Y, _
                          Bounds.Width, Bounds.Height)
        Return Result
    End Function

    ''' <summary>
    ''' Created from DisplayedArea on first use and disposed by both reset methods.
    ''' </summary>
    Private _CashedContourPath As GraphicsPath
    Private ReadOnly Property ContourPath() As GraphicsPath
        Get
            If Me._CashedContourPath Is Nothing Then
                Me._CashedContourPath = New GraphicsPath()
                Me._CashedContourPath.AddRectangle(Me.DisplayedArea)
            End If
            Return Me._CashedContourPath
        End Get
    End Property

    Public Overrides Sub SetPositionedGraphicsPath(ByVal Purpose As VeltaNoPhantomDrawingObjects.Purposes)
        'Do Nothing
    End Sub

    ''' <summary>
    ''' Construction points have no normal drawing; in this class they are painted only by
    ''' DrawSelected and DrawMouseOver.
    ''' </summary>
    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As System.Drawing.Color, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        'Do Nothing 
    End Sub

    ''' <summary>
    ''' Fills the large highlight circle with the half-transparent highlight brush, using the
    ''' point's context position, angle and scale.
    ''' </summary>
    Public Overrides Sub DrawMouseOver(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, _
                              Optional ByVal ConsiderScale As Boolean = True, _
                              Optional ByVal DrawingAreaOffSet As Point = Nothing, _
                              Optional ByVal BrushForHighlight As SolidBrush = Nothing, _
                              Optional ByVal SourceAngle As Integer = 0, _
                              Optional ByVal SourceScale As Single = 1, _
                              Optional ByVal SourcePosition As Point = Nothing, _
                              Optional ByVal MarginOffSet As Point = Nothing)

        Dim ThisGraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        Dim Path As GraphicsPath = Me.PertinentGraphicsPath(True).Clone
        Dim GraphicalElementAngle As Integer = Me.GetContextAngle(Context, False, False)
        Dim GraphicalElementPosition As Point = Me.GetContextPosition(Context)
        Dim GraphicalElementScale As Single
        Me.GetScaleFactors(Context, _
                           ZoomRatio, _
                           GraphicalElementScale, _
                           ConsiderScale)
        ' The offset is divided by the zoom, so (30, 60) at zoom 0.5 becomes (60, 120); a zoom of
        ' 0 gives Infinity or NaN, and CInt then raises an overflow.
        Dim DeltaXWithZoom As Integer = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim DeltaYWithZoom As Integer = CInt(DrawingAreaOffSet.Y / ZoomRatio)
        Dim DeltaWithZoom As New Point(DeltaXWithZoom, DeltaYWithZoom)
        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim DisplayZoomRatio As Single = ZoomRatio
        ' The enlargement here is five times smaller than in HitTest: ZoomRatio 0.05 gives 1 /
        ' (0.05 * 10) = 2 instead of 10.
        If ZoomRatio < 0.1 Then
            DisplayZoomRatio = 1 / (ZoomRatio * 10)
            Using PathMatrix As New Matrix()
                PathMatrix.Scale(DisplayZoomRatio, DisplayZoomRatio)
                Path.Transform(PathMatrix)
            End Using
        End If
        Dim AbsolutePath As GraphicsPath = Me.GetScaledAndTranslatedPath(Path, _
                                                                            GraphicalElementScale, _
                                                                            ZoomRatio, _
                                                                            GraphicalElementAngle, _
                                                                            GraphicalElementPosition, _
                                                                            DeltaWithZoom)
        AbsolutePath = Me.GetPathOffSetted(AbsolutePath, _
                                           ZoomRatio * ThisGraphicalElement.Scale(1), _
                                           MarginOffSet)
        GraphicalDisplayGraphics.FillPath(Me.HighlightedBrush, AbsolutePath)
        AbsolutePath.Dispose()
        Path.Dispose()

    End Sub

    Public Overrides Sub DrawHighlighted(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, _
                                         Optional ByVal ConsiderScale As Boolean = True, _
                                         Optional ByVal DrawingAreaOffSet As Point = Nothing, _
                                         Optional ByVal BrushForHighlight As SolidBrush = Nothing, _
                                         Optional ByVal SourceAngle As Integer = 0, _
                                         Optional ByVal SourceScale As Single = 1, _
                                         Optional ByVal SourcePosition As Point = Nothing, _
                                         Optional ByVal MarginOffSet As Point = Nothing)
        'Do Nothing
    End Sub
    Public Function StandardGetScaledAndTranslatedPath(ByVal SourceGraphicsPath As GraphicsPath, _
                                                       ByVal CurrentGraphicsScale As Single, _
                                                       ByVal CurrentPositionningScale As Single, _
                                                       ByVal Angle As Integer, _
                                                       ByVal Position As Point, _
                                                       Optional ByVal MouseDelta As Point = Nothing) As GraphicsPath

        Return MyBase.GetScaledAndTranslatedPath(SourceGraphicsPath, CurrentGraphicsScale, CurrentPositionningScale, Angle, Position, MouseDelta)
    End Function

    ''' <summary>
    ''' While a point is being dragged, it first redraws the whole parent as selected from a context
    ''' without this point, then fills this point's 50-unit circle with the opaque red FillBrush,
    ''' since no snap status is passed.
    ''' </summary>
    Public Overrides Sub DrawSelected(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, _
                                      ByVal ForActiveView As Boolean, _
                                      Optional ByVal MouseDelta As System.Drawing.Point = Nothing, _
                                      Optional ByVal DrawParentGrouping As Boolean = True, _
                                      Optional ByVal DrawConstructionPoints As Boolean = True, _
                                      Optional ByVal ConsiderScale As Boolean = True, _
                                      Optional ByVal SourceAngle As Integer = 0, _
                                      Optional ByVal SourceScale As Single = 1, _
                                      Optional ByVal SourcePosition As Point = Nothing, _
                                      Optional ByVal MarginOffSet As Point = Nothing)
        Dim ThisGraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        ' The shared flag is raised around the nested call so that any DrawSelected reached from
        ' the parent's drawing skips this block instead of recursing; scale 1 and an empty source
        ' position replace the caller's values.
        If ConstructionPointMouseDelta.IsEmpty = False AndAlso DrawObjectFromMovedConstructionPoint = False Then
            DrawObjectFromMovedConstructionPoint = True
            Dim ContextWithoutCurrentConstructionPoint As New VeltaNoDictionary(Context)
            ContextWithoutCurrentConstructionPoint.Remove(Me)
            Me.ParentGraphicalObject.DrawSelected(ContextWithoutCurrentConstructionPoint, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, MouseDelta, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, 1, New Point, MarginOffSet)
            DrawObjectFromMovedConstructionPoint = False
        End If
        Dim Path As GraphicsPath = Me.PertinentGraphicsPath(False).Clone
        Dim GraphicalElementAngle As Integer = Me.GetContextAngle(Context, False, False)
        Dim GraphicalElementPosition As Point = Me.GetContextPosition(Context)
        Dim GraphicalElementScale As Single
        Me.GetScaleFactors(Context, _
                           ZoomRatio, _
                           GraphicalElementScale, _
                           ConsiderScale)
        ' MouseDelta is divided by the zoom as in DrawMouseOver; its zero default leaves the
        ' circle where the context places it.
        Dim DeltaXWithZoom As Integer = CInt(MouseDelta.X / ZoomRatio)
        Dim DeltaYWithZoom As Integer = CInt(MouseDelta.Y / ZoomRatio)
        Dim DeltaWithZoom As New Point(DeltaXWithZoom, DeltaYWithZoom)
        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim AbsolutePath As GraphicsPath = Me.GetScaledAndTranslatedPath(Path, _
                                                                            GraphicalElementScale, _
                                                                            ZoomRatio, _
                                                                            GraphicalElementAngle, _
                                                                            GraphicalElementPosition, _
                                                                            DeltaWithZoom)
        AbsolutePath = Me.GetPathOffSetted(AbsolutePath, _
                                           ZoomRatio * ThisGraphicalElement.Scale(1), _
                                           MarginOffSet)
        GraphicalDisplayGraphics.FillPath(Me.FillBrush, AbsolutePath)
        AbsolutePath.Dispose()
        Path.Dispose()

    End Sub

    ''' <summary>
    ''' Lets a caller keep the shared mouse delta through one move by passing False; the flag is set
    ''' back to True after the inner call returns.
    ''' </summary>
    Public Overloads Sub Move(ByVal Context As VeltaNoDictionary, ByVal AbsoluteDelta As Point, ByVal SnapStatus As GridSnapStatuses, Optional ByVal MovedObjects As VeltaNoDictionary = Nothing, Optional ByVal ResetConstructionPointMouseDelta As Boolean = True, Optional ByVal ZoomRatio As Single = 1, Optional ByVal ParentMove As Boolean = False)
        Me.MustResetConstructionPointMouseDeltaAfterMove = ResetConstructionPointMouseDelta
        Me.Move(Context, AbsoluteDelta, ZoomRatio, SnapStatus, MovedObjects, ParentMove)
        Me.MustResetConstructionPointMouseDeltaAfterMove = True
    End Sub

    ''' <summary>
    ''' Wraps a single root element in a new context; that root becomes Context.List(0), which the
    ''' main overload uses for snapping.
    ''' </summary>
    Public Overloads Sub Move(ByVal RootGraphicalElement As VeltaNoGraphicalElement, ByVal InputRelativeDelta As Point, ByVal ZoomRatio As Single, ByVal SnapStatus As GridSnapStatuses, Optional ByVal MovedObjects As VeltaNoDictionary = Nothing, Optional ByVal ParentMove As Boolean = False, Optional ByVal MustRaiserefresh As Boolean = True)
        Dim Context As VeltaNoDictionary = New VeltaNoDictionary
        Context.Add(RootGraphicalElement, "")
        Me.Move(Context, InputRelativeDelta, ZoomRatio, SnapStatus, MovedObjects, ParentMove, MustRaiserefresh)
    End Sub

    ''' <summary>
    ''' Moves the point by a delta in this order: rotate it into the parent frame, snap it, add it
    ''' to the stored X and Y, compensate the other points when this is the position point, then
    ''' refresh the parent caches.
    ''' </summary>
    Public Overrides Sub Move(ByVal Context As VeltaNoDictionary, ByVal InputRelativeDelta As System.Drawing.Point, ByVal ZoomRatio As Single, ByVal SnapStatus As VeltaNoGraphicalElement.GridSnapStatuses, _
                              Optional ByVal MovedObjects As VeltaNoDictionary = Nothing, Optional ByVal ParentMove As Boolean = False, Optional ByVal MustRaiserefresh As Boolean = True)
        ' A point with no parent element is left untouched.
        If ParentGraphicalElement Is Nothing Then
            Exit Sub
        End If
        Dim RootGraphicalElement As VeltaNoGraphicalElement = Context.List(0)
        ' For ordinary points the delta is turned by the inverse of the parent's angle (Inverted
        ' True), so a drag along the screen axes becomes an offset in the parent's own frame;
        ' position points and cable indicator points keep the raw delta.
        If Me.IsPosition = False AndAlso Me.ParentCableIndicator Is Nothing Then
            InputRelativeDelta = GetRotatedPoint(Context, InputRelativeDelta, True)
        End If
        Dim DistanceScale As Single
        Dim SnappedToPreviousOffSet As PointF
        If Me.ParentGraphicalElement.ParentGraphicalElement Is Nothing = True Then
            DistanceScale = Me.ParentGraphicalElement.GetCombinedScalesEx(False) * ZoomRatio
        Else
            DistanceScale = Me.ParentGraphicalElement.ParentGraphicalElement.GetCombinedScalesEx(False) * ZoomRatio
        End If
        ' SnapToGridIfNeeded can also overwrite InputRelativeDelta through ByRef, so the
        ' compensation below uses the snapped delta.
        SnappedToPreviousOffSet = Me.SnapToGridIfNeeded(RootGraphicalElement, SnapStatus, InputRelativeDelta)
        ' Reads the stored property rather than the cached RelativeX, then writes through
        ' RelativeX; for example X = 100 plus a snapped delta of 20.4 gives CInt(120.4) = 120.
        Me.RelativeX = CInt(CInt(Me.Class("X", True).GetValue(Me, True)) + SnappedToPreviousOffSet.X)
        Me.RelativeY = CInt(CInt(Me.Class("Y", True).GetValue(Me, True)) + SnappedToPreviousOffSet.Y)
        If Me.MustResetConstructionPointMouseDeltaAfterMove Then
            ConstructionPointMouseDelta = Nothing
        End If

        If Me.IsPosition = True And ParentMove = False Then 'To avoid reccursive child resets from parent
            If Me.ParentDrawingObject IsNot Nothing _
                Or Me.ParentConnectionObject IsNot Nothing _
                Or Me.ParentAssociationBlock IsNot Nothing Then
                'If parent is drawing object or connection object, move other construction points to compensate for the move of the position construction point
                Dim NewInputRelativeDelta As Point = New Point(0 - InputRelativeDelta.X, 0 - InputRelativeDelta.Y)
                ' Worked example: moving the position point by (10, 0) moves every other point of
                ' the same parent by (-10, 0), which offsets the move of the position point.
                For Each cp As VeltaNoConstructionPoint In Me.ParentGraphicalObject.ConstructionPoints.List
                    If cp Is Me = False Then
                        ' The compensating moves pass no snapping and MustRaiserefresh True, so
                        ' each of them also resets the parent caches.
                        cp.Move(Context, NewInputRelativeDelta, ZoomRatio, GridSnapStatuses.None, MovedObjects, False, True)
                    End If
                Next
            End If
        End If

        ' Resets both the value and graphical caches of the parent so its shape follows the new
        ' point.
        If MustRaiserefresh Then
            If Me.ParentGraphicalElement IsNot Nothing Then
                Me.ParentGraphicalElement.ResetCashedValues(True)
                Me.ParentGraphicalElement.ResetGraphicalCashes(True)
                ' For a stretchable layout parent, the shared drag delta is cleared and the shared
                ' Point1BeingMoved flag is raised only while the layout width is updated.
                If Me.ParentStretchableLayoutInstance IsNot Nothing Then
                    ConstructionPointMouseDelta = Nothing
                    VeltaNoStretchableLayoutInstance.Point1BeingMoved = True
                    Me.ParentStretchableLayoutInstance.UpdateLayedOutWorkObjectWidth()
                    VeltaNoStretchableLayoutInstance.Point1BeingMoved = False
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the delta to apply: unchanged for non-position cable indicator points or when
    ''' snapping is off; otherwise the gap between the grid-snapped candidate position and the
    ''' current displayed position.
    ''' </summary>
    Private Function SnapToGridIfNeeded(ByVal RootGraphicalElement As VeltaNoGraphicalElement, _
                            ByVal SnapStatus As GridSnapStatuses, _
                            ByRef InputRelativeDelta As Point, _
                            Optional ByVal GraphicalContext As VeltaNoDictionary = Nothing) As PointF
        Dim Result As New PointF(CSng(InputRelativeDelta.X), CSng(InputRelativeDelta.Y))
        If Me.IsPosition = False AndAlso Me.ParentCableIndicator IsNot Nothing Then
            'Do not snap when case of cable indicator spline constructio point
            Return Result
        End If
        Select Case SnapStatus
            Case GridSnapStatuses.None
            Case Else
                Dim CurrentPosition As Point = Me.DisplayedPosition(RootGraphicalElement)
                Dim CandidatePointPosition As New Point(CurrentPosition.X + Result.X, _
                                                        CurrentPosition.Y + Result.Y)
                Dim MovingMouse As Boolean = False
                ' MovingMouse fills the SkipExtendedAxisSnap argument of GetPointSnappedToGrid, so
                ' keyboard moves skip extended-axis snapping.
                If VeltaNoGlobalStuff.Session.MoveFromKeyPress Then 'Keyboard initiated moves do not need grid alignment
                    MovingMouse = True
                End If
                Dim WasSnapped As Boolean = False
                ' Worked example: current position (100, 100) and delta (13, 7) give candidate
                ' (113, 107); if it snaps to (110, 110) with no extended-axis hit, the delta
                ' becomes (10, 10) and InputRelativeDelta is overwritten to match. When WasSnapped
                ' comes back True, the raw delta is returned unchanged.
                Dim SnappedPosition As Point = RootGraphicalElement.GetPointSnappedToGrid(CandidatePointPosition, _
                                                                                          SnapStatus, GraphicalContext, Nothing, MovingMouse, WasSnapped)
                If WasSnapped = False Then
                    Result.X = CSng(SnappedPosition.X - CurrentPosition.X)
                    Result.Y = CSng(SnappedPosition.Y - CurrentPosition.Y)
                    InputRelativeDelta = New Point(CInt(Result.X), CInt(Result.Y))
                End If
        End Select
        Return Result
    End Function

    ''' <summary>
    ''' When the base reports False, nothing here is cleared either. Otherwise it drops the cached
    ''' definitions, brushes, paths, positions and parent lookups; the parent flags are reset, so
    ''' the next access recomputes even where an old cached object is still held.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then
            Return False
        End If

        Me._CashedRelativeXPropertyDefinition = Nothing
        Me._CashedRelativeYPropertyDefinition = Nothing


        If Me._CashedContourPath IsNot Nothing Then Me._CashedContourPath.Dispose()
        Me._CashedContourPath = Nothing
        If Me._SelectableFillBrush IsNot Nothing Then Me._SelectableFillBrush.Dispose()
        Me._SelectableFillBrush = Nothing
        If Me._CashedUnselectableFillBrush IsNot Nothing Then Me._CashedUnselectableFillBrush.Dispose()
        Me._CashedUnselectableFillBrush = Nothing
        If Me._CashedHighlightedBrush IsNot Nothing Then Me._CashedHighlightedBrush.Dispose()
        Me._CashedHighlightedBrush = Nothing
        ' Disposing the shared path affects every instance; the next ConstructionPointPath call
        ' rebuilds it.
        If _ConstructionPointPath IsNot Nothing Then _ConstructionPointPath.Dispose()
        _ConstructionPointPath = Nothing
        Me._CashedDisplayedArea = Nothing

        Me._CashedParentDrawingObject = Nothing
        Me._CashedStoredPosition = Nothing
        Me._CashedParentConnectionObject = Nothing
        Me._CashedRoundDisplayedPosition = Nothing
        Me._CashedIndex = Nothing
        Me._CashedDisplayedPositions = New Dictionary(Of VeltaNoGraphicalElement, Point)

        Me._ParentDrawingObjectCashed = False
        Me._ParentConnectionObjectCashed = False
        Me._ParentAssociationBlockCashed = False
        Me._ParentCableIndicatorCashed = False

        Return True

    End Function

    ''' <summary>
    ''' Acts only when the changed definition is one this point still caches, which is the case
    ''' after a RelativeX or RelativeY get that no set has followed; a position point resets its
    ''' parent instead of its own positions.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        If ReferencePropertyDefinition Is Me._CashedRelativeXPropertyDefinition Then
            If Me.IsPosition = True Then
                Me.ParentGraphicalElement.ResetCashedValues(True)
            Else
                Me._CashedRelativeXPropertyDefinition = Nothing
                Me._CashedStoredPosition = Nothing
                Me._CashedDisplayedPositions = New Dictionary(Of VeltaNoGraphicalElement, Point)
                Me.ResetGraphicalCashes()
            End If
        End If
        If ReferencePropertyDefinition Is Me._CashedRelativeYPropertyDefinition Then
            If Me.IsPosition = True Then
                Me.ParentGraphicalElement.ResetCashedValues(True)
            Else
                Me._CashedRelativeYPropertyDefinition = Nothing
                Me._CashedStoredPosition = Nothing
                Me._CashedDisplayedPositions = New Dictionary(Of VeltaNoGraphicalElement, Point)
                Me.ResetGraphicalCashes()
            End If
        End If


    End Sub

    ''' <summary>
    ''' Like ResetCashedValues but limited to drawing caches: brushes, paths, area, stored and
    ''' displayed positions and the index. Property definitions, parent lookups and the rounded
    ''' displayed position are kept.
    ''' </summary>
    Public Overloads Overrides Function ResetGraphicalCashes(Optional ByVal SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) = False Then
            Return False
        End If
        If Me._CashedContourPath IsNot Nothing Then Me._CashedContourPath.Dispose()
        Me._CashedContourPath = Nothing
        If Me._SelectableFillBrush IsNot Nothing Then Me._SelectableFillBrush.Dispose()
        Me._SelectableFillBrush = Nothing
        If Me._CashedUnselectableFillBrush IsNot Nothing Then Me._CashedUnselectableFillBrush.Dispose()
        Me._CashedUnselectableFillBrush = Nothing
        If Me._CashedHighlightedBrush IsNot Nothing Then Me._CashedHighlightedBrush.Dispose()
        Me._CashedHighlightedBrush = Nothing
        If _ConstructionPointPath IsNot Nothing Then _ConstructionPointPath.Dispose()
        _ConstructionPointPath = Nothing
        Me._CashedDisplayedArea = Nothing
        Me._CashedStoredPosition = Nothing

        Me._CashedIndex = Nothing
        Me._CashedDisplayedPositions = New Dictionary(Of VeltaNoGraphicalElement, Point)
        Return True

    End Function

    ''' <summary>
    ''' Only the captured point gets a non-zero offset: any other point, or a call with no captured
    ''' point, returns (0, 0); the captured one returns the shared mouse delta, rotated by the
    ''' inverse parent angle unless it is a position point.
    ''' </summary>
    Public Function GetMouseOffSetPoint(Optional ByVal ZoomRatio As Single = 1) As Point
        'Warning: This function only works with floats - small, imprecise relative X,Y construction points may have offset problems
        Dim MouseOffSetPoint As New Point
        If MouseCapturedConstructionPoint Is Nothing Then
            Return MouseOffSetPoint
        End If
        Dim DistanceScale As Single = Me.GetCombinedScales(False) * ZoomRatio
        If MouseCapturedConstructionPoint Is Me Then
            MouseOffSetPoint = ConstructionPointMouseDelta
        End If
        If MouseOffSetPoint.IsEmpty = False _
            AndAlso Me.IsPosition() = False Then
            MouseOffSetPoint = Me.GetRotatedPoint(Me.GetNaturalGraphicalContext(Nothing, Nothing), MouseOffSetPoint, True)
        End If
        Return MouseOffSetPoint
    End Function

    ''' <summary>
    ''' Keeps the smaller component and rescales the larger one to Proportionality times the
    ''' smaller, keeping its sign; a zero component returns (0, 0), which also avoids a division by
    ''' zero below.
    ''' </summary>
    Public Function CorrectMouseOffSetAccordingToParentProportionality(ByVal MouseOffSet As Point) As Point
        'Case of a parent graphical element having its width and height link by proportionality constraint

        If Me.ParentGraphicalObject.KeepProportionalityWhileMovingConstructionPoints = False Then
            Return MouseOffSet
        Else
            'correct move so that proportionality is not altered when point 
            '1 of a drwing object is move
            'With a construction point showing proportionality

            If MouseOffSet.X = 0 Or MouseOffSet.Y = 0 Then
                'Special case: traight line - move can not respect proportionality since all its points are in
                'the same line
                'This behavior can be changed in line to simulate proportionality alteration
                Return New Point(0, 0)
            Else
                Dim NewMouseOffSet As New Point

                ' Worked example with Proportionality 2: (3, -10) gives X = 3 and Y = CInt(2 * -10
                ' / 10 * 3) = -6, while (10, 3) takes the other branch and gives (6, 3).
                If Math.Abs(MouseOffSet.X) < Math.Abs(MouseOffSet.Y) Then
                    NewMouseOffSet.X = MouseOffSet.X
                    NewMouseOffSet.Y = CInt(Me.ParentGraphicalObject.Proportionality * MouseOffSet.Y / Math.Abs(MouseOffSet.Y) * Math.Abs(MouseOffSet.X))
                Else
                    NewMouseOffSet.X = CInt(Me.ParentGraphicalObject.Proportionality * MouseOffSet.X / Math.Abs(MouseOffSet.X) * Math.Abs(MouseOffSet.Y))
                    NewMouseOffSet.Y = MouseOffSet.Y
                End If

                Return NewMouseOffSet
            End If

        End If
    End Function

    ''' <summary>
    ''' Rotates a vector by the parent element's context angle, or by its negative when Inverted;
    ''' with no parent element the point is returned unchanged.
    ''' </summary>
    Public Function GetRotatedPoint(ByVal GraphicalContext As VeltaNoDictionary, ByVal InitialPoint As Point, Optional ByVal Inverted As Boolean = False) As Point
        If Me.ParentGraphicalElement Is Nothing Then
            'NOTE: ParentGraphicalElement is null when this function is being used while reinterpreting of a 
            ' drawing object has yi=et to be completed (in this case, the drawing or workobject UpdateConstructionPointAlignmentInTopLevelHierarchy
            ' function is being used)
            Return InitialPoint
        End If
        ' Copies the context and applies Remove(Count - 1) to the copy, so the caller's dictionary
        ' is not changed.
        Dim ContextWithoutCurrentElement As New VeltaNoDictionary(GraphicalContext)
        ContextWithoutCurrentElement.Remove(ContextWithoutCurrentElement.Count - 1)
        Dim GraphicalElementAngle As Integer = Me.ParentGraphicalElement.GetContextAngle(ContextWithoutCurrentElement, Not Me.IsSibbling(Me.ParentGraphicalObject.Position), False)
        If Inverted Then
            GraphicalElementAngle = 0 - GraphicalElementAngle
        End If
        ' Converts degrees to radians, then applies x' = x cos - y sin, y' = x sin + y cos; at 90
        ' degrees (10, 0) becomes (0, 10), inverted at -90 it becomes (0, -10), and the Point
        ' constructor rounds each Double to an Integer.
        Dim FinalGraphicalElementAngle As Double = GraphicalElementAngle * Math.PI / 180
        Dim CurrentCos As Double = Math.Cos(FinalGraphicalElementAngle)
        Dim CurrentSin As Double = Math.Sin(FinalGraphicalElementAngle)
        'Angle 1: Rotate with current angle
        Dim RotatedPosition As New Point(InitialPoint.X * CurrentCos - InitialPoint.Y * CurrentSin, InitialPoint.X * CurrentSin + _
                                      InitialPoint.Y * CurrentCos)
        Return RotatedPosition
    End Function

    ''' <summary>
    ''' Snaps twice: first through the parent element, then the parent's result through the base
    ''' implementation with the same arguments; with no parent the position is returned as it is.
    ''' WasSnappedToExtendedAxis is ByRef in both calls, so the second call may overwrite what the
    ''' first reported.
    ''' </summary>
    Public Overrides Function GetPointSnappedToGrid(ByVal SourcePosition As System.Drawing.Point, ByVal SnapStatus As GridSnapStatuses, ByVal GraphicalContext As VeltaNoDictionary, ByVal MouseOffSetWithMovedObjectPosition As System.Drawing.Point, _
                                                    Optional ByVal SkipExtendedAxisSnap As Boolean = False,
                                                    Optional ByRef WasSnappedToExtendedAxis As Boolean = False) As Point
        If ParentGraphicalElement Is Nothing Then
            Return SourcePosition
        Else
            Dim ParentConstructionPointMagneticPosition As Point = ParentGraphicalElement.GetPointSnappedToGrid(SourcePosition, SnapStatus, GraphicalContext, MouseOffSetWithMovedObjectPosition, SkipExtendedAxisSnap, WasSnappedToExtendedAxis)
            Return MyBase.GetPointSnappedToGrid(ParentConstructionPointMagneticPosition, SnapStatus, GraphicalContext, MouseOffSetWithMovedObjectPosition, SkipExtendedAxisSnap, WasSnappedToExtendedAxis)
        End If
    End Function

    ''' <summary>
    ''' Checks the first entry of the parent's construction point list rather than IsPosition; only
    ''' that entry is exempt from flipping.
    ''' </summary>
    Public Overrides Sub Flip(ByVal ReferenceGraphicalElement As VeltaNoGraphicalElement, _
                               ByVal FlipOrientation As VeltaNoGraphicalElement.FlipOrientations, _
                               Optional ByVal ReferenceDisplayedArea As Rectangle = Nothing)
        If Me.ParentGraphicalObject.ConstructionPoints.List(0) Is Me Then
            'Position constructin point is not affected by flipping
            Exit Sub
        End If
        MyBase.Flip(ReferenceGraphicalElement, FlipOrientation, ReferenceDisplayedArea)
    End Sub

    ''' <summary>
    ''' A base result identical to the argument means nothing was replaced and the caches stay;
    ''' otherwise the displayed-position cache is cleared in place, and a position point also resets
    ''' its parent.
    ''' </summary>
    Public Overrides Function UpdateObjectInChildrenCashes(ObjectToUpdate As VeltaNoObject) As VeltaNoObject
        Dim Result As VeltaNoObject = MyBase.UpdateObjectInChildrenCashes(ObjectToUpdate)
        If Result Is ObjectToUpdate Then
            Return Result
        End If
        Me._CashedDisplayedPositions.Clear()
        If Me.IsPosition Then
            Me.Parent(False).ResetCashedValues(True)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' After the base scaling succeeds, the stored offset is multiplied by the factor, so 1.5 turns
    ''' (10, -4) into (15, -6); a failure shows an error message naming the parent's label and
    ''' returns False.
    ''' </summary>
    Public Overrides Function ScaleElement(Optional ByVal ScaleFactor As Single = 1.0) As Boolean
        If MyBase.ScaleElement(ScaleFactor) = False Then
            Return False
        End If
        Try
            Me.StoredPosition = _
                New Point(Me.StoredPosition.X * ScaleFactor, Me.StoredPosition.Y * ScaleFactor)
        Catch ex As Exception
            Session.ShowMessage("Problem scaling graphical element " & Me.Parent(False).DisplayedLabel(False), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The parent graphical object decides whether this point may be removed; when it refuses,
    ''' nothing is deleted.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        If Me.ParentGraphicalObject.CanDeleteConstructionPoint(Me) Then
            'Note: delete from cut operation set to false due to stack overflow error
            'Cut the work object including the graphical element to which the construction point linked to a move belongs
            'while being used to cut the objects linked by the move: the construction point fails verification
            'If it was also controlled by cut operations, a stack overflow error would happen
            MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, False)
        End If
    End Sub


#End Region

#Region "Other"

    ''' <summary>
    ''' Starts from the base exports and then, when printable, adds each displayed child with a
    ''' context extended by that child, passing the same list through every call.
    ''' </summary>
    Public Overrides Function GetExportedObjects(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
        AlreadyExportedObjects = MyBase.GetExportedObjects(GraphicalContext, AlreadyExportedObjects)
        If Me.Printable = False Then
            Return AlreadyExportedObjects
        End If
        For Each SubGraphicalElement As VeltaNoGraphicalElement In Me.ChildrenGraphicalElements.List 'Case of a drawing object, construction points must be exported as well
            If SubGraphicalElement.Displayed Then
                Dim SubGraphicalElementGraphicalContext As New VeltaNoDictionary(GraphicalContext)
                SubGraphicalElementGraphicalContext.Add(SubGraphicalElement, "")
                AlreadyExportedObjects = SubGraphicalElement.GetExportedObjects(SubGraphicalElementGraphicalContext, AlreadyExportedObjects)
            End If
        Next
        Return AlreadyExportedObjects
    End Function

    ''' <summary>
    ''' Construction points supply no snap axes: SetSnapAxis returns Nothing and CollectSnapAxis
    ''' adds nothing.
    ''' </summary>
    Public Overrides Function SetSnapAxis(ByVal GraphicalContext As VeltaNoDictionary) As List(Of VeltaNoSnapAxis)
        Return Nothing
    End Function

    Public Overrides Sub CollectSnapAxis(ByRef SnapAxisCollector As VeltaNoSnapAxisCollector, ByVal GraphicalContext As VeltaNoDictionary)
        'Do Nothing
    End Sub

#End Region

    ''' <summary>
    ''' Orders points first by sheet, using each sheet's position in the sheet list of the first
    ''' point's root work object, then by their Index string within a sheet.
    ''' </summary>
    Public Shared Function SortConstructionPointsBasedOnGlobalGraphicalPosition(ByVal SourceConstructionPoints As VeltaNoDictionary) As VeltaNoDictionary
        Dim OrderedConstructionPoints As New VeltaNoDictionary
        ' Empty input, a first entry that is not a construction point, or one without a root work
        ' object returns the input dictionary itself, unsorted.
        If SourceConstructionPoints.Count = 0 Then
            Return SourceConstructionPoints
        End If
        Dim FirstConstructionPoint As VeltaNoConstructionPoint = TryCast(SourceConstructionPoints.List(0), VeltaNoConstructionPoint)
        If FirstConstructionPoint Is Nothing Then
            Return SourceConstructionPoints
        End If
        If FirstConstructionPoint.RootWorkObject Is Nothing Then
            Return SourceConstructionPoints
        End If
        Dim Sheets As List(Of VeltaNoObject) = FirstConstructionPoint.RootWorkObject.GetAllSheets(False)
        Try
            Dim SortedConstructionPoints As New SortedList(Of Integer, SortedList(Of String, VeltaNoConstructionPoint))
            For Each MovedConstructionPoint As VeltaNoConstructionPoint In SourceConstructionPoints.List
                ' Points with no parent sheet, or whose sheet has no parent work object, are left
                ' out of the result; a sheet missing from the list gets IndexOf -1 and sorts
                ' before all others.
                If Not MovedConstructionPoint.ParentSheet(True) Is Nothing _
                    AndAlso Not MovedConstructionPoint.ParentSheet(True).ParentWorkObject Is Nothing Then
                    Dim SheetIndex As Integer = Sheets.IndexOf(MovedConstructionPoint.ParentSheet(True))
                    Dim SheetList As SortedList(Of String, VeltaNoConstructionPoint)
                    If SortedConstructionPoints.ContainsKey(SheetIndex) Then
                        SheetList = SortedConstructionPoints(SheetIndex)
                    Else
                        SheetList = New SortedList(Of String, VeltaNoConstructionPoint)
                        SortedConstructionPoints.Add(SheetIndex, SheetList)
                    End If
                    ' Equal Index values are made unique by adding a counter: the first "00352850"
                    ' is stored as "003528500" and the next as "003528501".
                    Dim SameIndexCounter As Integer = 0
                    Dim BaseIndex As String = MovedConstructionPoint.Index(MovedConstructionPoint.TopLevelParentGraphicalElement)
                    Do
                        Dim CurrentIndex As String = BaseIndex + SameIndexCounter.ToString
                        If SheetList.ContainsKey(CurrentIndex) = False Then
                            SheetList.Add(CurrentIndex, MovedConstructionPoint)
                            Exit Do
                        End If
                        SameIndexCounter += 1
                    Loop
                End If
            Next
            ' SortedList enumerates keys in ascending order: sheets by number, and points by key
            ' string under the default string comparer.
            For Each SheetIndexKeyPair As KeyValuePair(Of Integer, SortedList(Of String, VeltaNoConstructionPoint)) In SortedConstructionPoints
                Dim SheetConstructionPoints As SortedList(Of String, VeltaNoConstructionPoint) = SheetIndexKeyPair.Value
                For Each ConstructionPointKeyPair As KeyValuePair(Of String, VeltaNoConstructionPoint) In SheetConstructionPoints
                    Dim ConstructionPoint As VeltaNoConstructionPoint = ConstructionPointKeyPair.Value
                    OrderedConstructionPoints.Add(ConstructionPoint, "")
                Next
            Next
            Return OrderedConstructionPoints
        Catch ex As Exception
            ' Any exception, including a non-construction point met in the loop, returns the
            ' unsorted input.
            Return SourceConstructionPoints
        End Try

    End Function

    ''' <summary>
    ''' Prefix for Index: "0" unless the top-level parent is a sheet whose title block uses line
    ''' numbers and isolates numbering by rung section; in that case it is the title block's column
    ''' value for the point's X on that sheet. Any failure also gives "0".
    ''' </summary>
    Private Function GerRungNumberIndexValue() As String
        'Added for indexing objects on number sheets
        Dim ZeroResult As String = "0"
        Try
            Dim ParentSheet As VeltaNoSheet = TryCast(Me.TopLevelParentGraphicalObject, VeltaNoSheet)
            If ParentSheet Is Nothing Then
                Return ZeroResult
            End If
            If ParentSheet.TitleBlock Is Nothing Then
                Return ZeroResult
            End If
            If Not ParentSheet.TitleBlock.UseLineNumbers Then
                Return ZeroResult
            End If
            If Not ParentSheet.TitleBlock.IsolateNumberingByRungNumberSection Then
                Return ZeroResult
            End If
            'Case when number sections must be taken into account for indexing
            Dim ConstructionPointPosition As Point = Me.DisplayedPosition(ParentSheet)
            Return ParentSheet.TitleBlock.GetColumnNumberValue(ConstructionPointPosition.X, -1)
        Catch ex As Exception
            Return ZeroResult
        End Try
    End Function

    ''' <summary>
    ''' After the base notification, a position point drops its graphical caches. A change to the X
    ''' or Y property also resets a stretchable layout parent and a drawing object parent, and a
    ''' non-position point under an image object resets that object's cached image.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
        If Me.IsPosition Then
            Me.ResetGraphicalCashes()
        End If
        Dim ValueHolderProperty As VeltaNoProperty = TryCast(ValueHolder, VeltaNoProperty)
        If ValueHolderProperty IsNot Nothing Then
            If ValueHolderProperty.Name = "X" OrElse ValueHolderProperty.Name = "Y" Then
                Dim ParentLayoutInstance As VeltaNoStretchableLayoutInstance = TryCast(Me.Parent(False), VeltaNoStretchableLayoutInstance)
                If ParentLayoutInstance IsNot Nothing Then
                    ParentLayoutInstance.ResetCashedValues(True)
                End If
                If Me.ParentDrawingObject IsNot Nothing Then
                    Me.ParentDrawingObject.ResetCashedValues(True)
                End If
                If Me.IsPosition = False AndAlso Me.ParentImageObject IsNot Nothing Then
                    Me.ParentImageObject.ResetCashedImage()
                End If
            End If
        End If

    End Sub

#End Region

End Class
