''' <summary>
''' A work block that draws itself as a harness boot once it has a parent graphical object and its
''' connection point carries at least two connected connections; otherwise drawing, selection
''' drawing and bounds fall back to the base block. The boot shape is built from the first rectangle
''' child. That rectangle's path is shifted down by half its height to form one extremity, which is
''' copied and rotated to each distinct connection orientation and combined with a central circle.
''' Four private caches (connections, rectangle, shape path, extremity path) are filled lazily by
''' the private properties. The two reset overrides clear them, disposing the cached GraphicsPath
''' objects.
''' </summary>
Public Class VeltaNoHarnessBootBlock
    Inherits VeltaNoWorkBlock

    ''' <summary>
    ''' Blank-creation constructor: only hands the flag to the base class and raises no child-added
    ''' notification on any parent.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject, ByVal SubObjects As List(Of VeltaNoGraphicalObject), ByVal ContextGraphicalElement As VeltaNoGraphicalElement, Optional ByVal GraphicalBlockClassName As String = "Harness boot block", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ReferencePoint As Point = Nothing)

        ' The base receives the caller's arguments plus a fixed True, the fixed text "Harness
        ' boot" and Nothing as its last argument.
        MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, "Harness boot", ReferencePoint, Nothing)

        ' When called from a derived class the child-added notification is skipped here, leaving
        ' it to the derived constructor. Otherwise Parent must not be Nothing, because it is
        ' dereferenced on the next line.
        If FromDerivedClass = False Then

            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If

    End Sub

#Region "   PRIVATES"
    ''' <summary>
    ''' Connections reachable through this block's connection point, keyed by connection point;
    ''' Nothing means not yet computed.
    ''' </summary>
    Private _CashedConnectedConnections As Dictionary(Of VeltaNoConnectionPoint, VeltaNoConnection) = Nothing
    ''' <summary>
    ''' First rectangle child; it stays Nothing when no child is a rectangle, so the search runs
    ''' again on every access in that case.
    ''' </summary>
    Private _CashedReferencedRectangleObject As VeltaNoRectangleObject = Nothing
    ''' <summary>
    ''' Combined boot outline in unscaled, unrotated block coordinates centred on the origin; each
    ''' draw clones and transforms it, and the reset methods dispose it.
    ''' </summary>
    Private _CashedContextShapePath As Drawing2D.GraphicsPath = Nothing
    ''' <summary>
    ''' One extremity (the rectangle path shifted by half its height) before rotation; it remains
    ''' Nothing without a rectangle child or rectangle path.
    ''' </summary>
    Private _CashedBootExtremityPath As Drawing2D.GraphicsPath = Nothing

#End Region

#Region "   PRIVATE PROPERTIES"
    Private ReadOnly Property ConnectionPoint() As VeltaNoConnectionPoint
        Get
            ' Nothing when Position is not a VeltaNoConnectionPoint, which makes
            ' ConnectedConnections an empty dictionary.
            Return TryCast(Position, VeltaNoConnectionPoint)
        End Get
    End Property
    Private ReadOnly Property ConnectedConnections() As Dictionary(Of VeltaNoConnectionPoint, VeltaNoConnection)
        Get

            If _CashedConnectedConnections Is Nothing Then

                If ConnectionPoint IsNot Nothing Then

                    ' Copying the result into a new Dictionary keeps the cache independent of the
                    ' collection the connection point returns; the cache is rebuilt only after
                    ' ResetCashedValues.
                    _CashedConnectedConnections = New Dictionary(Of VeltaNoConnectionPoint, VeltaNoConnection)(ConnectionPoint.GetConnectedConnections(False))
                Else

                    ' An empty dictionary rather than Nothing lets every "Count < 2" test fall
                    ' back to base behaviour without a null check.
                    _CashedConnectedConnections = New Dictionary(Of VeltaNoConnectionPoint, VeltaNoConnection)
                End If
            End If

            Return _CashedConnectedConnections
        End Get
    End Property

    Private ReadOnly Property ChamferedCornerRadius() As Integer
        Get


            ' Falls back to 0 when the block has no rectangle child.
            If ReferencedRectangleObject IsNot Nothing Then

                Return ReferencedRectangleObject.ChamferedCornerRadius

            Else

                Return 0

            End If

        End Get
    End Property

    Private ReadOnly Property ReferencedRectangleObject() As VeltaNoRectangleObject
        Get


            If _CashedReferencedRectangleObject Is Nothing Then

                ' Scans children in list order and keeps the first VeltaNoRectangleObject found;
                ' that child serves as the boot's style and size template instead of being drawn
                ' on its own.
                For Each GraphicalObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List

                    Dim RectangleObject As VeltaNoRectangleObject = TryCast(GraphicalObject, VeltaNoRectangleObject)

                    If RectangleObject IsNot Nothing Then

                        _CashedReferencedRectangleObject = RectangleObject

                        Exit For
                    End If

                Next

            End If

            Return _CashedReferencedRectangleObject

        End Get
    End Property

    Private ReadOnly Property ContextShapePath() As Drawing2D.GraphicsPath
        Get


            If _CashedContextShapePath Is Nothing Then

                ' GetContextShapePath always returns a path object, so once computed this property
                ' never yields Nothing; the path may be empty.
                _CashedContextShapePath = GetContextShapePath()
            End If

            Return _CashedContextShapePath

        End Get
    End Property
    Private ReadOnly Property BootExtremityPath() As Drawing2D.GraphicsPath
        Get

            If _CashedBootExtremityPath Is Nothing Then

                ' When GetBootExtremityPath returns Nothing the cache stays empty, so it is
                ' retried on each access.
                _CashedBootExtremityPath = GetBootExtremityPath()
            End If

            Return _CashedBootExtremityPath

        End Get
    End Property


#End Region

#Region "   PUBLIC METHODES"
    Public Overrides Sub SetPosition(ByVal NewPosition As System.Drawing.Point, Optional ByVal MustRefresh As Boolean = True)

        ' The first call creates the block's connection point at NewPosition, with Me as owner and
        ' the refresh flag inverted into the constructor. The local variable is not used again.
        ' Later calls move the existing Position through its relative coordinates instead.
        If ConstructionPoints.Count = 0 Then

            Dim ConnectionPoint As New VeltaNoConnectionPoint(Me, NewPosition.X, NewPosition.Y, False, False, Not MustRefresh, True)

        Else

            Position.RelativeX(1, False) = NewPosition.X
            Position.RelativeY(1, False) = NewPosition.Y
        End If

    End Sub

#End Region

#Region "   GRAPHICS"
    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)


        ' Select Case True runs the first case whose condition is true. Example: a boot with a
        ' parent and three connections, two of which share one orientation, reaches DrawConnected
        ' and gets a shape with two extremities.
        Select Case True

            Case ParentGraphicalObject Is Nothing

                MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)

            Case ConnectedConnections.Count < 2

                MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)

            Case Else

                DrawConnected(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)

        End Select

    End Sub

    ''' <summary>
    ''' Draws in this order: contour, then every child except the template rectangle, then the boot
    ''' shape (outline then fill), then connection points. Because the fill comes after the outline,
    ''' it covers the inner half of the stroke.
    ''' </summary>
    Private Sub DrawConnected(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)


        'VERIFIE QUE L'OBJET SOIT AFFICHE
        If Not Displayed Then

            Exit Sub
        End If

        'VERIF SI LE DESSIN EST POUR L'IMPRESSION
        If Not Printable Then

            If VeltaNoGlobalStuff.DrawForPrint Then

                Exit Sub
            End If

        End If


        If DrawContour = True Then

            DrawBlockContour(Context, GraphicalDisplayGraphics, ZoomRatio, ContourPen(ZoomRatio, Context), DrawingAreaOffSet, ConsiderScale, MarginOffSet)
        End If


        '================================================================================================================================================
        'DESSIN DES COMPOSANTS
        '================================================================================================================================================
        For Each GraphicalObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List

            ' The template rectangle is skipped because it appears only through the combined boot
            ' shape.
            If GraphicalObject IsNot ReferencedRectangleObject Then

                ' Each child gets a copy of the current context with itself appended, so the
                ' context chain grows by one entry per nesting level.
                Dim ObjectContext As New VeltaNoDictionary(Context)
                ObjectContext.Add(GraphicalObject, "")

                GraphicalObject.Draw(ObjectContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)

            End If

        Next


        '================================================================================================================================================
        'DESSIN DE LA FORME
        '================================================================================================================================================
        If ReferencedRectangleObject IsNot Nothing Then

            ' Anti-aliasing is set on the shared Graphics and not restored, so it stays active for
            ' whatever is drawn afterwards.
            GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            ' A clone is handed to the transform so the cached shape, which later draws and
            ' GetDispayedAreaForConnectedBoot reuse, is not the object being transformed.
            Dim ContextShapePath As Drawing2D.GraphicsPath = Me.ContextShapePath.Clone()

            'RECUPERE LA ROTATION DU CONTEXTE COURANT
            Dim ContextAngle As Integer = GetContextAngle(Context, False, False)

            Dim ContextPosition As Point = GetContextPosition(Context, False, 0)

            ' The caller's SourcePosition is added on top of the position resolved from the
            ' context.
            ContextPosition.Offset(SourcePosition)

            'RECUPERE LES RATIOS DE VISUALISATION
            Dim ContextScale As Single
            GetScaleFactors(Context, ZoomRatio, ContextScale, ConsiderScale)

            ' Converts the screen offset to drawing units; the assignment to Integer rounds to the
            ' nearest even number on ties. Example: offset 250 at zoom 2 gives 125; offset 5 at
            ' zoom 2 gives 2.5, which becomes 2.
            Dim ZoomOffSetX As Integer = DrawingAreaOffSet.X / ZoomRatio
            Dim ZoomOffSetY As Integer = DrawingAreaOffSet.Y / ZoomRatio
            Dim ZoomOOfFSet As New Point(ZoomOffSetX, ZoomOffSetY)

            Dim ScaledAndTranslatedPath As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(ContextShapePath, ContextScale, ZoomRatio, ContextAngle, ContextPosition, ZoomOOfFSet)

            ' The margin offset is applied using the zoom multiplied by the top-level element's
            ' scale, after the scale, rotation and translation step.
            ScaledAndTranslatedPath = GetPathOffSetted(ScaledAndTranslatedPath, ZoomRatio * TopLevelParentGraphicalElement.Scale(1), MarginOffSet)

            ' Any exception from DrawPath is caught and ignored, so the fill and connection points
            ' are still drawn.
            Try

                GraphicalDisplayGraphics.DrawPath(ReferencedRectangleObject.DrawingPen(ContextScale, Nothing), ScaledAndTranslatedPath)

            Catch ex As Exception

            End Try

            If ReferencedRectangleObject.Fill Then

                ' A new brush is created for each draw from the rectangle's fill colour and
                ' disposed straight after use.
                Dim Brush As New SolidBrush(ReferencedRectangleObject.FillColor)

                GraphicalDisplayGraphics.FillPath(Brush, ScaledAndTranslatedPath)

                Brush.Dispose()

            End If

            ' Only the final transformed path is disposed here.
            ScaledAndTranslatedPath.Dispose()
        End If


        '================================================================================================================================================
        'DESIN DES POINTS DE CONNEXION
        '================================================================================================================================================
        If DrawConnectionPoints And Not ForThumbnail Then
            ' Connection points are drawn only when enabled and never for thumbnails; both
            ' operands of And are evaluated.
            DrawTheConnectionPoints(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
        End If

    End Sub

    Public Overrides Sub DrawSelected(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal BackColor As Color, ByVal ForActiveView As Boolean, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)

        ' Uses the same dispatch as Draw, so selection rendering matches the way the block is
        ' normally drawn.
        Select Case True

            Case ParentGraphicalObject Is Nothing

                MyBase.DrawSelected(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)


            Case ConnectedConnections.Count < 2

                MyBase.DrawSelected(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)


            Case Else

                DrawSelectedWhenConnected(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)

        End Select


    End Sub

    ''' <summary>
    ''' Mirrors DrawConnected with these differences: children get DrawSelected, the outline is a
    ''' dashed pen in BackColor, and connection points are not drawn.
    ''' </summary>
    Public Sub DrawSelectedWhenConnected(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal BackColor As Color, ByVal ForActiveView As Boolean, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)

        ' Requires at least one entry in Context; an empty context fails here, before the
        ' Displayed test.
        Dim GraphicalElement As VeltaNoGraphicalElement = Context.List(0)

        'VERIFIE QUE L'OBJET SOIT AFFICHE
        If Displayed = False Then
            Exit Sub
        End If

        'VERIF SI LE DESSIN EST POUR L'IMPRESSION
        If Printable = False Then

            If VeltaNoGlobalStuff.DrawForPrint Then
                Exit Sub
            End If
        End If

        '================================================================================================================================================
        'DESSINE LE CONTOUR
        '================================================================================================================================================
        If DrawContour = True Then

            DrawBlockContour(Context, GraphicalDisplayGraphics, ZoomRatio, ContourPen(ZoomRatio, Context), DrawingAreaOffSet, ConsiderScale, MarginOffSet)
        End If

        '================================================================================================================================================
        'DESSIN DES COMPOSANTS
        '================================================================================================================================================
        For Each GraphicalObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List

            If GraphicalObject IsNot ReferencedRectangleObject Then

                Dim ObjectContext As New VeltaNoDictionary(Context)
                ObjectContext.Add(GraphicalObject, "")

                GraphicalObject.DrawSelected(ObjectContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)

            End If
        Next

        '================================================================================================================================================
        'DESSIN DE LA FORME
        '================================================================================================================================================
        If ReferencedRectangleObject IsNot Nothing Then

            GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            Dim ContextShapePath As Drawing2D.GraphicsPath = Me.ContextShapePath.Clone()

            'RECUPERE LA ROTATION DU CONTEXTE COURANT
            Dim ContextAngle As Integer = GetContextAngle(Context, False, False)

            Dim ContextPosition As Point = GetContextPosition(Context, False, 0)

            ContextPosition.Offset(SourcePosition)

            'RECUPERE LES RATIOS DE VISUALISATION
            Dim ContextScale As Single
            GetScaleFactors(Context, ZoomRatio, ContextScale, ConsiderScale)

            Dim ZoomOffSetX As Integer = DrawingAreaOffSet.X / ZoomRatio
            Dim ZoomOffSetY As Integer = DrawingAreaOffSet.Y / ZoomRatio
            Dim ZoomOOfFSet As New Point(ZoomOffSetX, ZoomOffSetY)

            Dim ScaledAndTranslatedPath As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(ContextShapePath, ContextScale, ZoomRatio, ContextAngle, ContextPosition, ZoomOOfFSet)

            ScaledAndTranslatedPath = GetPathOffSetted(ScaledAndTranslatedPath, ZoomRatio * TopLevelParentGraphicalElement.Scale(1), MarginOffSet)

            ' Pen width is the rectangle's line width times the zoom, rounded to an Integer.
            ' Example: width 2 at zoom 1.5 gives 3. Using disposes the pen.
            Using SelectionPen As New Pen(BackColor, CInt(ReferencedRectangleObject.LineWidth * ZoomRatio))

                SelectionPen.DashStyle = Drawing2D.DashStyle.Dash
                ' Dash lengths are in multiples of the pen width: 4 widths drawn, 2 widths gap,
                ' with rounded dash ends.
                SelectionPen.DashPattern = New Single() {4, 2}
                SelectionPen.DashCap = Drawing2D.DashCap.Round

                Try
                    GraphicalDisplayGraphics.DrawPath(SelectionPen, ScaledAndTranslatedPath)
                Catch ex As Exception

                End Try


            End Using


            ' The fill follows the dashed outline, as in DrawConnected, so the shape body looks
            ' the same when selected.
            If ReferencedRectangleObject.Fill Then

                Dim Brush As New SolidBrush(ReferencedRectangleObject.FillColor)

                GraphicalDisplayGraphics.FillPath(Brush, ScaledAndTranslatedPath)

                Brush.Dispose()

            End If

            ScaledAndTranslatedPath.Dispose()
        End If

    End Sub


    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean

        ' When the base reset returns False, the local caches are left untouched and False is
        ' passed on to the caller.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then

            Return False
        End If

        ' Clearing the connection cache forces ConnectedConnections to query the connection point
        ' again; _CashedReferencedRectangleObject is kept across this reset.
        _CashedConnectedConnections = Nothing

        ' GraphicsPath holds GDI+ resources, so the cached instance is disposed before the
        ' reference is dropped.
        If _CashedContextShapePath IsNot Nothing Then

            _CashedContextShapePath.Dispose()
            _CashedContextShapePath = Nothing

        End If

        If _CashedBootExtremityPath IsNot Nothing Then

            _CashedBootExtremityPath.Dispose()
            _CashedBootExtremityPath = Nothing

        End If

        _CashedConnectedConnections = Nothing

        Return True

    End Function


    ''' <summary>
    ''' A lighter reset that clears only the two cached paths; the connection and rectangle caches
    ''' survive it.
    ''' </summary>
    Public Overrides Function ResetGraphicalCashes(Optional ByVal SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean


        If Not MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) Then

            Return False
        End If

        ' Shape and extremity are dropped together because the shape is assembled from the
        ' extremity.
        If _CashedContextShapePath IsNot Nothing Then

            _CashedContextShapePath.Dispose()
            _CashedContextShapePath = Nothing

        End If

        If _CashedBootExtremityPath IsNot Nothing Then

            _CashedBootExtremityPath.Dispose()
            _CashedBootExtremityPath = Nothing

        End If

        Return True

    End Function

    Private Function GetContextShapePath() As Drawing2D.GraphicsPath

        ' Winding fill mode makes the overlapping extremities and the circle fill as one solid
        ' area instead of cancelling each other out where they overlap.
        Dim GraphicsPath As New Drawing2D.GraphicsPath(Drawing2D.FillMode.Winding)

        ' Returns an empty path, not Nothing, when fewer than two connections exist or no
        ' extremity can be built.
        If ConnectedConnections.Count < 2 OrElse BootExtremityPath Is Nothing Then

            Return GraphicsPath
        End If

        ' Collects distinct orientations only. Contains uses exact Single equality, so 90 and
        ' 90.0001 would both be kept.
        Dim OrientationList As New List(Of Single)


        'AJOUTE EN PREMIERE POSITION LES ORIENTATIONS DES BOOTS
        For Each Entry As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In ConnectedConnections

            Dim Connection As VeltaNoConnection = Entry.Value
            Dim ConnectionPoint As VeltaNoConnectionPoint = Entry.Key

            ' The orientation is measured for this connection point relative to the top-level
            ' parent graphical object.
            Dim Orientation As Single = Connection.Orientation(TopLevelParentGraphicalObject, ConnectionPoint)

            If OrientationList.Contains(Orientation) = False Then

                OrientationList.Add(Orientation)
            End If
        Next

        ' Sorting fixes the figure order. Example: connections at 180, 0, 90 and 0 give the list
        ' 0, 90, 180, and three extremities are drawn.
        OrientationList.Sort()

        'DESSINE LA SOURCE SUR CHACUNE DES ORIENTATION
        For Each Angle As Single In OrientationList

            ' Each extremity is kept as its own figure within the combined path.
            GraphicsPath.StartFigure()

            Using BootPath As Drawing2D.GraphicsPath = TryCast(BootExtremityPath.Clone, Drawing2D.GraphicsPath)
                Using ScalingMatrix As New Drawing2D.Matrix

                    ' Matrix.Rotate turns about the origin, in degrees. Because the extremity was
                    ' shifted down beforehand, each copy points out from the block origin like a
                    ' spoke. Example: a shift of 10 along Y rotated by 90 ends up at -10 along X.
                    ScalingMatrix.Rotate(Angle)
                    BootPath.Transform(ScalingMatrix)

                    GraphicsPath.AddPath(BootPath, True)

                End Using
            End Using

            GraphicsPath.CloseFigure()

        Next

        Dim Sp As Drawing.Rectangle

        ' The hub circle's diameter is 1.25 times the rectangle's displayed height, centred on the
        ' origin. Example: a height of 30 gives 37.5, stored as 38, so X and Y are -19.
        Sp.Width = ReferencedRectangleObject.DisplayedArea.Height * 1.25
        Sp.Height = Sp.Width
        Sp.X = -Sp.Width / 2
        Sp.Y = Sp.X

        GraphicsPath.AddEllipse(Sp)

        Dim Reg As New Region(GraphicsPath)

        Return GraphicsPath

    End Function


    ''' <summary>
    ''' Returns Nothing when there is no rectangle child or the rectangle has no path; callers treat
    ''' that as "no boot shape".
    ''' </summary>
    Private Function GetBootExtremityPath() As Drawing2D.GraphicsPath

        If ReferencedRectangleObject Is Nothing Then
            Return Nothing
        End If

        If ReferencedRectangleObject.GetRectanglePath Is Nothing Then
            Return Nothing

        End If

        ' The rectangle's path is cloned so the translation below does not move the rectangle's
        ' own geometry.
        Dim GraphicsPath As Drawing2D.GraphicsPath = TryCast(ReferencedRectangleObject.GetRectanglePath.Clone, Drawing2D.GraphicsPath)

        Using ScalingMatrix As New Drawing2D.Matrix

            ' The half height is rounded to an Integer. Example: a height of 25 gives 12.5, which
            ' becomes 12.
            ScalingMatrix.Translate(0, CInt(ReferencedRectangleObject.DisplayedArea.Height / 2))
            GraphicsPath.Transform(ScalingMatrix)

        End Using

        Return GraphicsPath

    End Function

    Protected Overrides Function GetDisplayedArea() As Rectangle

        ' Uses the same dispatch as Draw, so the reported bounds match the geometry that is
        ' actually drawn.
        Select Case True

            Case ParentGraphicalObject Is Nothing

                Return MyBase.GetDisplayedArea

            Case ConnectedConnections.Count < 2

                Return MyBase.GetDisplayedArea

            Case Else

                Return GetDispayedAreaForConnectedBoot()

        End Select

    End Function

    ''' <summary>
    ''' Bounds are the union of every child except text, background objects and the template
    ''' rectangle, each placed through its natural context, plus the bounds of the boot shape.
    ''' FirstChild is False until the first area has been merged, which forces that area to seed the
    ''' four limits.
    ''' </summary>
    Private Function GetDispayedAreaForConnectedBoot() As Rectangle

        Dim MinX As Integer, MaxX As Integer, MinY As Integer, MaxY As Integer, FirstChild As Boolean = False

        'RECHERCHE LES LIMITES DE CHAQUE ENFANTS POUR TROUVER LES LIMITES DU BLOC
        For Each GraphicalObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List

            Dim TextObject As VeltaNoTextObject = TryCast(GraphicalObject, VeltaNoTextObject)

            If TextObject Is Nothing AndAlso GraphicalObject.IsBackgroundObject = False AndAlso GraphicalObject IsNot ReferencedRectangleObject Then


                'RECUPERE LE CONTEXT NATUREL DE L'OBJET FILS
                Dim ObjectContext As VeltaNoDictionary = GraphicalObject.GetNaturalGraphicalContext(Me, Nothing)

                ' Each child's position, angle and combined scale are resolved within its own
                ' natural context, so the box is in block coordinates.
                Dim Position As Point = GraphicalObject.GetContextPosition(ObjectContext, True, 0)

                Dim Context As New VeltaNoDictionary
                Context.Add(Me, "")

                Dim Angle As Integer = GraphicalObject.GetContextAngle(ObjectContext, True, False)
                Dim Scale As Single = GraphicalObject.GetCombinedScalesEx(False)

                ' Zoom ratio 1 and no drawing offset keep the area in unzoomed block units,
                ' consistent with the untransformed ContextShapePath.
                Dim TranslatedPath As Drawing2D.GraphicsPath = GraphicalObject.GetScaledAndTranslatedPath(TryCast(GraphicalObject.ObjectPath(Me).Clone, Drawing2D.GraphicsPath), Scale, 1, Angle, Position, Nothing)
                Dim Area As RectangleF = TranslatedPath.GetBounds
                TranslatedPath.Dispose()

                ' The floating bounds are converted to integer points before being compared.
                Dim FirstPoint As New Point(Area.X, Area.Y)
                Dim SecondPoint As New Point(Area.Right, Area.Bottom)

                If MinX > FirstPoint.X Or FirstChild = False Then

                    MinX = FirstPoint.X

                End If

                If MaxX < SecondPoint.X Or FirstChild = False Then

                    MaxX = SecondPoint.X
                End If

                If MinY > FirstPoint.Y Or FirstChild = False Then

                    MinY = FirstPoint.Y
                End If

                If MaxY < SecondPoint.Y Or FirstChild = False Then

                    MaxY = SecondPoint.Y
                End If

                FirstChild = True
            End If
        Next

        ' This test always passes because ContextShapePath never returns Nothing. An empty path
        ' reports zero bounds, which either seed the limits at the origin or widen them to include
        ' it.
        If ContextShapePath IsNot Nothing Then

            Dim Area As RectangleF = ContextShapePath.GetBounds
            Dim FirstPoint As New Point(Area.X, Area.Y)
            Dim SecondPoint As New Point(Area.Right, Area.Bottom)

            If MinX > FirstPoint.X Or FirstChild = False Then

                MinX = FirstPoint.X

            End If

            If MaxX < SecondPoint.X Or FirstChild = False Then

                MaxX = SecondPoint.X
            End If

            If MinY > FirstPoint.Y Or FirstChild = False Then

                MinY = FirstPoint.Y
            End If

            If MaxY < SecondPoint.Y Or FirstChild = False Then

                MaxY = SecondPoint.Y
            End If

        End If

        Dim Sp As Drawing.Rectangle

        Sp.X = MinX
        Sp.Y = MinY
        Sp.Width = MaxX - MinX
        Sp.Height = MaxY - MinY

        'Definition d'une taille minimale
        If Sp.Height = 0 Then
            Sp.Height = 100
            Sp.Y -= 50
        End If

        If Sp.Width = 0 Then
            Sp.Width = 100
            Sp.X -= 50
        End If

        Return Sp

    End Function

#End Region

End Class
