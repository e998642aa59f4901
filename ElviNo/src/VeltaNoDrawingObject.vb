' Serves as the abstract base for shapes drawn from a single outline path, supplying line
' appearance, painting, highlighting and hit testing. Line style, width and colour live as named
' property definitions on the object's class; each getter reads its value once and caches it, and
' pens and the unscaled outline are built lazily from those values. HitTest, Draw, DrawSelected
' and DrawMouseOver share one pipeline: clone the outline, take angle, position and scale from the
' context, transform the path, then offset it by the margin. ResetCashedValues,
' ResetGraphicalCashes and UpdateCashedProperty clear those caches so the next read rebuilds them.
' New objects take their initial line settings from the session, and edits to those properties are
' written back to session settings.
Imports WW.Cad.Model.Entities
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports ElviNo.VeltaNoPropertyDefinition

''' <summary>
''' The geometry comes from GetDrawingPath(1). This class caches that outline and transforms it for
''' each paint or hit test, and it holds the pens used to stroke it.
''' </summary>
Public MustInherit Class VeltaNoDrawingObject
    Inherits VeltaNoGraphicalObject


    ''' <summary>
    ''' Passes the flag straight to the base. Line properties are not seeded and the parent is not
    ''' notified.
    ''' </summary>
    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    ''' <summary>
    ''' Seeds the line properties from the session. Unless FromDerivedClass is True, it also tells
    ''' the parent that a child was added.
    ''' </summary>
    Public Sub New(Parent As VeltaNoObject, Optional GraphicalClassName As String = "", Optional IsSystem As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional FromDerivedClass As Boolean = False)
        MyBase.New(Parent, GraphicalClassName, IsSystem, [ReadOnly], True, Nothing)
        ' Runs after the base constructor so that the class property definitions exist when the
        ' values are written.
        InitialiseLineProperties()
        ' When a derived constructor passes True, no notification is raised here, and raising it
        ' is then left to that caller.
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub


    ''' <summary>
    ''' Returns a construction point's element when the mouse is on a handle of this object while it
    ''' is the only selection. Otherwise it returns Me if the mouse is inside the filled shape or
    ''' close to its outline, and Nothing if neither. Context is ByRef: after a handle hit, it is
    ''' replaced by the context extended with that point.
    ''' </summary>
    Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, AbsoluteMousePosition As Point, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, SelectedObjects As VeltaNoSelectedUIItemList, Optional ConsiderScale As Boolean = True, Optional SurfaceTest As Boolean = False, Optional SourceScale As Single = 1, Optional ShowEmptyAttributeNames As Boolean = False, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing) As VeltaNoGraphicalElement

        ' Context must not be empty, and its first entry must be a VeltaNoGraphicalElement. The
        ' cast runs before any early return, so a bad context fails even for a hidden object.
        Dim ParentGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)
        If Not Displayed Then Return Nothing

        ' An object without construction points is treated as having no geometry to hit.
        If ConstructionPoints.Count = 0 Then
            Return Nothing
        End If

        If Not Displayed OrElse IsBackgroundObject Then Return Nothing


        ' Handles are only tested when this object is the sole selection, so a multi-selection is
        ' hit as whole objects.
        If SelectedObjects.Count = 1 AndAlso SelectedObjects.ContainsVeltaNoObject(Me) Then
            For Each ConstructionPoint As VeltaNoConstructionPoint In ConstructionPoints.List
                ' Each point is tested against its own copy of the context, so the caller's
                ' context changes only when a point is actually hit.
                Dim PointContext As New VeltaNoDictionary(Context)
                PointContext.Add(ConstructionPoint, "")
                Dim HitTestElement = ConstructionPoint.HitTest(PointContext, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, False, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)
                If HitTestElement IsNot Nothing Then
                    Context = PointContext
                    Return HitTestElement
                End If
            Next
        End If
        Dim ReturnValue As VeltaNoDrawingObject = Nothing
        ' Works on a clone so the cached DrawingPath is never passed into the transform; the clone
        ' is disposed before returning.
        Dim TestPath = CType(DrawingPath.Clone, GraphicsPath)
        Dim Angle = GetContextAngle(Context, False, False)
        Dim Position = GetContextPosition(Context, False, 0)
        ' An omitted SourcePosition is the default Point (0, 0), so by default there is no shift.
        Position.Offset(SourcePosition)

        Dim ScaleFactor As Single
        ' ScaleFactor is filled in by GetScaleFactors through its ByRef argument.
        GetScaleFactors(Context, ZoomRatio, ScaleFactor, ConsiderScale)
        Dim ScaledAndTranslatedGraphicalPath = GetScaledAndTranslatedPath(TestPath, ScaleFactor, ZoomRatio, Angle, Position, Nothing)
        ' The margin offset is applied after scaling, using the zoom multiplied by the parent
        ' element's scale.
        ScaledAndTranslatedGraphicalPath = GetPathOffSetted(ScaledAndTranslatedGraphicalPath, ZoomRatio * ParentGraphicalElement.Scale(1), MarginOffSet)
        ' Filled shapes are hit anywhere inside. Unfilled shapes are hit only near the outline,
        ' and the base Fill always returns False.
        Select Case Fill
            Case True
                If ScaledAndTranslatedGraphicalPath.IsVisible(AbsoluteMousePosition, GraphicalDisplayGraphics) Then
                    ReturnValue = Me
                End If
            Case False
                ' Uses a clone of the cached highlight pen, so widening it here does not change
                ' the pen used for mouse-over drawing.
                Dim TestPen As Pen = CType(HighlightedPen(ZoomRatio).Clone, Pen)
                ' Thin lines get a 10-pixel tolerance band. For example, LineWidth 2 at context
                ' scale 1 gives a LinePen width of 2, so the test pen becomes 10 wide and the
                ' mouse hits within about 5 pixels of the line. Calling LinePen also resets the
                ' width of the shared cached pen.
                If LinePen(1, Context).Width < 10 Then TestPen.Width = 10
                If ScaledAndTranslatedGraphicalPath.IsOutlineVisible(AbsoluteMousePosition, TestPen, GraphicalDisplayGraphics) Then
                    ReturnValue = Me
                End If
                TestPen.Dispose()
        End Select
        TestPath.Dispose()
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Key under which the line style property definition is looked up on the object's class.
    ''' </summary>
    Public Const LineStyleName As String = "Line Style"
    ''' <summary>
    ''' Solid is an alias with the same value as Plain, so code that tests for Plain also matches
    ''' Solid.
    ''' </summary>
    Public Enum LineStyles As Integer
        Plain
        Dotted
        Axis

        Solid = Plain
    End Enum

    ''' <summary>
    ''' A definition of Nothing marks _CashedLineStyle as stale; the getter re-reads the value only
    ''' in that case.
    ''' </summary>
    Private _CashedLineStylePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedLineStyle As LineStyles


    ''' <summary>
    ''' Works the same way for the width: Nothing forces the next LineWidth read to recompute
    ''' _CashedLineWidth.
    ''' </summary>
    Private _CashedLineWidthPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedLineWidth As Integer
    ''' <summary>
    ''' Maps the stored style string to the enum and caches the result until the definition field is
    ''' cleared.
    ''' </summary>
    Public Property LineStyle As LineStyles
        Get
            If _CashedLineStylePropertyDefinition Is Nothing Then

                Try

                    ' If the lookup throws, the definition stays Nothing and the next read tries
                    ' again. If only GetValue throws, the definition is already set, so Plain
                    ' stays cached until a reset.
                    _CashedLineStylePropertyDefinition = MyClass.Class(LineStyleName, True)
                    Dim LineStyleString As String = _CashedLineStylePropertyDefinition.GetValue(Me, True)
                    ' Any string other than the dotted or axis constant, including the plain one,
                    ' maps to Plain.
                    Select Case LineStyleString
                        Case cstDottedDrawingLineStyle
                            _CashedLineStyle = LineStyles.Dotted
                        Case cstAxisDrawingLineStyle
                            _CashedLineStyle = LineStyles.Axis
                        Case Else
                            _CashedLineStyle = LineStyles.Plain
                    End Select
                Catch ex As Exception
                    _CashedLineStyle = LineStyles.Plain
                End Try
            End If
            Return _CashedLineStyle
        End Get
        Set(value As LineStyles)
            ' Solid has the same value as Plain, so it falls through to Case Else and stores the
            ' plain string.
            Select Case value
                Case LineStyles.Dotted
                    MyClass.Class(LineStyleName, True).SetValue(Me, cstDottedDrawingLineStyle, True, False)
                Case LineStyles.Axis
                    MyClass.Class(LineStyleName, True).SetValue(Me, cstAxisDrawingLineStyle, True, False)
                Case Else
                    MyClass.Class(LineStyleName, True).SetValue(Me, cstPlainDrawingLineStyle, True, False)
            End Select
            ' Clearing the definition forces the next get to re-read the value. The setter itself
            ' leaves _CashedPen untouched, so the dash pattern changes only after a reset.
            _CashedLineStylePropertyDefinition = Nothing
        End Set
    End Property
    ''' <summary>
    ''' Returns the stored width multiplied by Scale(1), rounded and clamped to at least 1. It
    ''' returns 1 when there is no class or when reading fails.
    ''' </summary>
    Public Property LineWidth As Integer
        Get
            Try
                If _CashedLineWidthPropertyDefinition Is Nothing Then
                    ' Returns 1 without caching anything, so a later read retries once the class
                    ' exists.
                    If MyClass.Class Is Nothing Then Return 1
                    _CashedLineWidthPropertyDefinition = MyClass.Class("Line width", True)
                    ' CInt rounds half to even. A stored 3 at scale 1.5 gives 4.5, which rounds to
                    ' 4. A stored 1 at scale 0.4 gives 0, which the next line raises to 1.
                    _CashedLineWidth = CInt(CInt(_CashedLineWidthPropertyDefinition.GetValue(Me, True)) * Scale(1))
                    If _CashedLineWidth < 1 Then _CashedLineWidth = 1
                End If
                Return _CashedLineWidth
            Catch ex As Exception
                Return 1
            End Try
        End Get
        Set(ByVal value As Integer)
            ' Stores the value unscaled. Because the definition is then cleared, the next get
            ' recomputes the width with the scale applied, replacing the value assigned below.
            MyClass.Class("Line width", True).SetValue(Me, value.ToString, True, False)
            _CashedLineWidth = value
            _CashedLineWidthPropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' The base always strokes the outline and ignores assignment; subclasses override this
    ''' property to change that.
    ''' </summary>
    Public Overridable Property DrawLine As Boolean
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
    ''' <summary>
    ''' The base never fills and ignores assignment, so Draw, HitTest and DrawSelected treat base
    ''' objects as outline-only.
    ''' </summary>
    Public Overridable Property Fill As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
    Public Overridable Property FillColor As System.Drawing.Color
        Get
        End Get
        Set(ByVal value As System.Drawing.Color)

        End Set
    End Property
    ''' <summary>
    ''' 255 is fully opaque in the alpha range 0 to 255.
    ''' </summary>
    Public Overridable Property FillColorTransparency As Integer
        Get
            Return 255
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property


    ''' <summary>
    ''' Color used when drawing the drawing's segments.
    ''' </summary>
    Private _DrawingLineColorPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Holds the resolved colour, already dark-mode adjusted when it was read outside printing.
    ''' </summary>
    Private _CashedDrawingLineColor As Color = Nothing


    ''' <summary>
    ''' The colour is stored as an ARGB integer. A parent block that uses a drawing colour overrides
    ''' it, and monochrome printing forces black.
    ''' </summary>
    Public Overridable Property DrawingLineColor As System.Drawing.Color
        Get
            If _DrawingLineColorPropertyDefinition Is Nothing Then

                ' The definition is assigned before the Try, so a failed read caches White until a
                ' reset clears the definition.
                _DrawingLineColorPropertyDefinition = MyClass.Class("Line color", True)
                Try

                    ' The stored value is converted to an integer and read as ARGB, matching the
                    ' ToArgb string the setter writes.
                    Dim ReturnValue As Color = Color.FromArgb(_DrawingLineColorPropertyDefinition.GetValue(Me, True))
                    If Not (Session.IsPrinting) AndAlso (Session.DarkMode) Then
                        ReturnValue = VeltaNoCommonControlTools.GetDarkModeColor(ReturnValue, False, False)
                    End If
                    _CashedDrawingLineColor = ReturnValue
                Catch ex As Exception
                    _CashedDrawingLineColor = Color.White
                End Try
            End If
            ' Checked on every read rather than cached, so a block colour change takes effect
            ' without resetting this object. The block colour takes precedence over monochrome
            ' printing.
            If Not (ParentGraphicalBlock Is Nothing) AndAlso (ParentGraphicalBlock.UseDrawingColor) Then
                Return ParentGraphicalBlock.DrawingColor
            End If
            ' Only the returned value is replaced by black; the cached screen colour is kept for
            ' later non-printing reads.
            Select Case (Session.IsPrinting) AndAlso (Session.PrintToMonochrome)
                Case True
                    Return Color.FromArgb(0, 0, 0)
                Case Else
                    Return _CashedDrawingLineColor
            End Select
        End Get
        Set(ByVal value As System.Drawing.Color)
            ' The colour is stored as given. Dark-mode conversion happens only on read, so stored
            ' values stay independent of the display mode.
            MyClass.Class("Line color", True).SetValue(Me, value.ToArgb.ToString, True, False)
            _DrawingLineColorPropertyDefinition = Nothing
            ' Drops the cached pens and outline so they are rebuilt with the new colour.
            ResetGraphicalCashes(False)
        End Set
    End Property

    ''' <summary>
    ''' A single pen is shared by every caller of LinePen, and its width is rewritten on each call.
    ''' </summary>
    Private _CashedPen As Pen
    ''' <summary>
    ''' The pen's colour and dash style are fixed when it is built. Its width is recomputed on every
    ''' call, so a caller should not keep the returned pen across another LinePen call.
    ''' </summary>
    Public ReadOnly Property LinePen(Optional ZoomRatio As Single = 1, Optional Context As VeltaNoDictionary = Nothing) As Pen
        Get
            If _CashedPen Is Nothing Then
                _CashedPen = New Pen(DrawingLineColor, LineWidth)
                Select Case LineStyle
                    Case LineStyles.Axis
                        ' GDI+ dash lengths are multiples of the pen width, so this gives a long
                        ' dash, gap, short dash, gap pattern that scales with line thickness.
                        _CashedPen.DashPattern = New Single() {12F, 2F, 4F, 2F}
                        _CashedPen.DashStyle = Drawing2D.DashStyle.Custom
                        _CashedPen.DashCap = Drawing2D.DashCap.Round
                    Case LineStyles.Dotted
                        ' A short dash of 4 followed by a gap of 2, again scaled by the pen width.
                        _CashedPen.DashPattern = New Single() {4F, 2F}
                        _CashedPen.DashStyle = Drawing2D.DashStyle.Custom
                        _CashedPen.DashCap = Drawing2D.DashCap.Round
                    Case Else
                        _CashedPen.DashStyle = Drawing2D.DashStyle.Solid
                End Select
                _CashedPen.StartCap = Drawing2D.LineCap.Round
                _CashedPen.EndCap = Drawing2D.LineCap.Round
            End If
            Dim Scale = 1F
            ' The context scale is only included when a context is passed; Draw passes Nothing and
            ' relies on the zoom argument instead.
            If Context IsNot Nothing Then Scale = GetContextScale(Context, False)
            ' For example, LineWidth 2, context scale 1.5 and zoom 2 give a width of 6. The
            ' product is rounded by CInt.
            _CashedPen.Width = CInt(LineWidth * Scale * ZoomRatio)
            Return _CashedPen
        End Get
    End Property


    Private _CashedHighlightedPen As Pen
    ''' <summary>
    ''' A half-transparent copy of the line colour, used for mouse-over drawing and as the base of
    ''' the hit-test pen.
    ''' </summary>
    Public ReadOnly Property HighlightedPen(Optional ZoomRatio As Single = 1) As Pen
        Get
            If _CashedHighlightedPen Is Nothing Then
                ' The colour is captured once, when the pen is built; later colour changes reach
                ' it only after the cached pen is reset.
                Dim HighLightedColor = Color.FromArgb(128, DrawingLineColor.R, DrawingLineColor.G, DrawingLineColor.B)
                _CashedHighlightedPen = New Pen(HighLightedColor)
                _CashedHighlightedPen.EndCap = LineCap.Round
                _CashedHighlightedPen.StartCap = LineCap.Round
            End If

            ' The width is recomputed on every call, because callers pass different zoom ratios.
            _CashedHighlightedPen.Width = GetHighlightedPenWidth(LineWidth, ZoomRatio)
            Return _CashedHighlightedPen
        End Get
    End Property

    ''' <summary>
    ''' Always the class name; UseExtendedLabel has no effect here.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Return MyBase.Class.Name
        End Get
    End Property

    Protected _CashedDrawingPath As GraphicsPath
    ''' <summary>
    ''' The outline at scale 1, built once and reused. Drawing code clones it or builds a fresh path
    ''' before transforming.
    ''' </summary>
    Protected Overridable ReadOnly Property DrawingPath As GraphicsPath
        Get
            If _CashedDrawingPath Is Nothing Then
                _CashedDrawingPath = GetDrawingPath(1)
            End If
            Return _CashedDrawingPath
        End Get
    End Property

    Public Overrides ReadOnly Property DrawConstructionPointsOnSelection As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Returns the cached outline itself, unscaled and whatever element is passed. A reset disposes
    ''' this instance, so callers must not dispose it or hold it across a reset.
    ''' </summary>
    Public Overrides ReadOnly Property ObjectPath(RootGraphicalElement As VeltaNoGraphicalElement) As System.Drawing.Drawing2D.GraphicsPath
        Get
            Return DrawingPath
        End Get
    End Property


    Public Overridable Property Propertionality As Single
        Get
            Return -1
        End Get
        Set(ByVal value As Single)

        End Set
    End Property

    Public Overrides ReadOnly Property IsNavigationalObject() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Builds the outline in top-level coordinates at zoom 1, with no draw-area offset, and hands
    ''' it to the top-level element's watermark collection for the given purpose.
    ''' </summary>
    Public Overrides Sub SetPositionedGraphicsPath(Purpose As VeltaNoPhantomDrawingObjects.Purposes)

        ' Cloned so that the cached outline is not the path handed to the transform.
        Dim TestPath = CType(DrawingPath.Clone, GraphicsPath)

        Dim Angle = GetCombinedAngles(GetNaturalGraphicalContext(Nothing, Nothing), False)
        Dim Position = Me(TopLevelParentGraphicalElement, False, True, 0)
        Dim Scale As Single
        If ParentGraphicalElement IsNot Nothing Then

            Scale = GetCombinedScalesEx(False)
        End If
        Dim WaterMark = TopLevelParentGraphicalElement.WatermarkDrawingObjects
        WaterMark.AddPathIfNeeded(GetScaledAndTranslatedPath(TestPath, Scale, 1, Angle, Position, Nothing), Purpose)

    End Sub

    ''' <summary>
    ''' Fixed mid-grey used instead of the background colour for the selection dashes in dark mode.
    ''' </summary>
    Private Shared ReadOnly _AlternativeDarkodeDottedLineColor As Color = Color.FromArgb(255, 100, 100, 100)
    ''' <summary>
    ''' In light mode the dashes are painted in the background colour, so the line appears broken
    ''' into dashes. In dark mode they are painted grey.
    ''' </summary>
    Private ReadOnly Property AlternativeDarkodeDottedLineColor(CurrentBackColor As Color) As Color
        Get
            Select Case Session.DarkMode
                Case True
                    Return _AlternativeDarkodeDottedLineColor
                Case Else
                    Return CurrentBackColor
            End Select
        End Get
    End Property


    ''' <summary>
    ''' Paints the fill, when the shape is closed and filled, and then the outline, using the same
    ''' transform pipeline as HitTest.
    ''' </summary>
    Public Overrides Sub Draw(Context As VeltaNoDictionary, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, ShowGrid As Boolean, BackColor As Drawing.Color, Optional DrawingAreaOffSet As Point = Nothing, Optional ConsiderScale As Boolean = True, Optional ForThumbnail As Boolean = False, Optional ShowEmptyAttributeNames As Boolean = False, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing)


        Dim ParentGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)
        If Not Displayed Then Exit Sub
        ' When output is being produced for print, objects marked as not printable are skipped.
        If Not Printable AndAlso VeltaNoGlobalStuff.DrawForPrint Then Exit Sub
        ' Objects still being created are not painted here; DrawSelected paints them on the active
        ' view.
        If [InCreation] Then Exit Sub
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim RectangleGraphicalPath = CType(DrawingPath.Clone, GraphicsPath)
        Dim Angle = GetContextAngle(Context, False, False)
        Dim Position = GetContextPosition(Context, False, 0)
        Position.Offset(SourcePosition)

        Dim ScaleFactor As Single
        GetScaleFactors(Context, ZoomRatio, ScaleFactor, ConsiderScale)
        ' The offset is divided by the zoom and rounded. For example, (30, 15) at zoom 2 becomes
        ' (15, 8), because CInt rounds 7.5 to the even 8.
        Dim DrawAreaOffSetX = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim DrawAreaOffSetY = CInt(DrawingAreaOffSet.Y / ZoomRatio)
        Dim DrawAreaOffSet As New Point(DrawAreaOffSetX, DrawAreaOffSetY)
        Dim ScaledAndTranslatedGraphicalPath = GetScaledAndTranslatedPath(RectangleGraphicalPath, ScaleFactor, ZoomRatio, Angle, Position, DrawAreaOffSet)
        ScaledAndTranslatedGraphicalPath = GetPathOffSetted(ScaledAndTranslatedGraphicalPath, ZoomRatio * ParentGraphicalElement.Scale(1), MarginOffSet)

        ' The fill is painted first so that the outline drawn afterwards stays on top of it.
        If Closed Then
            If Fill Then
                Dim FillBrush = New SolidBrush(FillColor)
                GraphicalDisplayGraphics.FillPath(FillBrush, ScaledAndTranslatedGraphicalPath)
                FillBrush.Dispose()
            End If
        End If
        If DrawLine Then
            Try
                ' ScaleFactor is passed as the pen's zoom argument. Any exception from drawing is
                ' swallowed, so a bad path leaves the outline unpainted without stopping the
                ' redraw.
                GraphicalDisplayGraphics.DrawPath(LinePen(ScaleFactor, Nothing), ScaledAndTranslatedGraphicalPath)
            Catch ex As Exception

            End Try


            ScaledAndTranslatedGraphicalPath.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Paints the base selection, then a half-transparent fill, the normal outline and a dashed
    ''' overlay. When the object is drawn in its own parent's context, it also paints each
    ''' construction point.
    ''' </summary>
    Public Overrides Sub DrawSelected(Context As VeltaNoDictionary, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, BackColor As Drawing.Color, ForActiveView As Boolean, Optional DrawingAreaOffSet As Point = Nothing, Optional DrawParentGrouping As Boolean = True, Optional DrawConstructionPoints As Boolean = True, Optional ConsiderScale As Boolean = True, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing)
        Dim ContextGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)
        If ConstructionPoints.Count = 0 Then Exit Sub
        ' An object in creation is still painted on the active view, so the user can see it while
        ' drawing.
        If ([InCreation]) And (Not ForActiveView) Then Exit Sub
        If Not Displayed Then Exit Sub
        MyBase.DrawSelected(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)

        ' SourceAngle is added to the context angle and is also passed when the position is worked
        ' out.
        Dim Angle = GetContextAngle(Context, False, False) + SourceAngle
        Dim Position = GetContextPosition(Context, False, SourceAngle)

        Dim ScaleFactor As Single
        GetScaleFactors(Context, ZoomRatio, ScaleFactor, ConsiderScale)
        Dim DrawAreaOffSetX = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim DrawAreaOffSetY = CInt(DrawingAreaOffSet.Y / ZoomRatio)
        Dim DrawAreaOffSet As New Point(DrawAreaOffSetX, DrawAreaOffSetY)
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' Builds a fresh outline at scale 1 instead of cloning the cached one.
        Dim ScaledAndTranslatedGraphicalPath = GetScaledAndTranslatedPath(Me.GetDrawingPath(1), ScaleFactor, ZoomRatio, Angle, Position, DrawAreaOffSet)
        ScaledAndTranslatedGraphicalPath = GetPathOffSetted(ScaledAndTranslatedGraphicalPath, ZoomRatio * ContextGraphicalElement.Scale(1), MarginOffSet)
        If Fill Then
            ' The fill colour is drawn at alpha 128, so content underneath shows through.
            Dim HighLightedColor = Color.FromArgb(128, FillColor.R, FillColor.G, FillColor.B)
            Dim NewBrush = New SolidBrush(HighLightedColor)
            GraphicalDisplayGraphics.FillPath(NewBrush, ScaledAndTranslatedGraphicalPath)
            NewBrush.Dispose()
        End If
        GraphicalDisplayGraphics.DrawPath(LinePen(ZoomRatio, Nothing), ScaledAndTranslatedGraphicalPath)
        ' The dashed pen has the same rounded width as the line pen at this zoom, so its dashes
        ' cover the line exactly. For example, width 3 at zoom 1.5 gives 4.5, which rounds to 4.
        Dim ShadowPen As New Pen(AlternativeDarkodeDottedLineColor(BackColor), CInt(LineWidth * ZoomRatio))
        ShadowPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash
        ShadowPen.DashPattern = New Single() {4.0F, 2.0F}
        ShadowPen.DashCap = Drawing2D.DashCap.Round
        Try
            GraphicalDisplayGraphics.DrawPath(ShadowPen, ScaledAndTranslatedGraphicalPath)
        Catch ex As Exception

        End Try
        ShadowPen.Dispose()
        ScaledAndTranslatedGraphicalPath.Dispose()

        ' Handles are not painted while DrawObjectFromMovedConstructionPoint is set.
        If Not VeltaNoConstructionPoint.DrawObjectFromMovedConstructionPoint Then
            ' Handles are drawn only when the context's first element is this object's own parent
            ' graphical element.
            If ParentGraphicalElement Is ContextGraphicalElement Then

                For Each ConstructionPoint As VeltaNoConstructionPoint In Me.ConstructionPoints.List

                    ' Each point gets its own context copy, extended with that point.
                    Dim PointContext As New VeltaNoDictionary(Context)
                    PointContext.Add(ConstructionPoint, "")
                    Try

                        ' An exception from one point is swallowed, so the remaining points are
                        ' still drawn.
                        ConstructionPoint.DrawSelected(PointContext, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, True, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
                    Catch ex As Exception

                    End Try
                Next
            End If
        End If



    End Sub

    ''' <summary>
    ''' Scanning stops at the first item that is not an editor item and returns False, even if a
    ''' later item is the parent grouping.
    ''' </summary>
    Private Function IsParentGraphicalGroupingSelected(SelectedObjects As List(Of VeltaNoInterfaces.IVeltaNoUIItem)) As Boolean
        If ParentGraphicalGrouping Is Nothing Then Return False
        For Each Item In SelectedObjects
            Dim EditorItem = TryCast(Item, VeltaNoInterfaces.IVeltaNoGraphicalEditorItem)
            If EditorItem Is Nothing Then Return False
            If EditorItem.SourceVeltaNoObject Is ParentGraphicalGrouping Then Return True
        Next
        Return False

    End Function

    ''' <summary>
    ''' Strokes the transformed outline with the highlight pen, or with a pen made from
    ''' BrushForHighlight when one is given. Unlike Draw, it does not check Displayed and does not
    ''' apply SourcePosition.
    ''' </summary>
    Public Overrides Sub DrawMouseOver(Context As VeltaNoDictionary, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, BackColor As System.Drawing.Color, Optional ConsiderScale As Boolean = True, Optional DrawingAreaOffSet As Point = Nothing, Optional BrushForHighlight As SolidBrush = Nothing, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing)
        Dim ParentGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)


        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim ObjectPath = CType(DrawingPath.Clone, GraphicsPath)
        Dim Angle = GetContextAngle(Context, False, False)
        Dim Position = GetContextPosition(Context, False, 0)

        Dim ScaleFactor As Single
        GetScaleFactors(Context, ZoomRatio, ScaleFactor, ConsiderScale)
        Dim DrawAreaOffSetX = CInt(DrawingAreaOffSet.X / ZoomRatio)
        Dim DrawAreaOffSetY = CInt(DrawingAreaOffSet.Y / ZoomRatio)
        Dim DrawAreaOffSet As New Point(DrawAreaOffSetX, DrawAreaOffSetY)
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim ScaledPath = GetScaledAndTranslatedPath(ObjectPath, ScaleFactor, ZoomRatio, Angle, Position, DrawAreaOffSet)
        ScaledPath = GetPathOffSetted(ScaledPath, ZoomRatio * ParentGraphicalElement.Scale(1), MarginOffSet)

        Dim HighlightPen As Pen
        ' The cached highlight pen is reused without disposal; only a pen created here from the
        ' brush is disposed after drawing.
        If BrushForHighlight Is Nothing Then
            HighlightPen = HighlightedPen(ZoomRatio)
        Else
            HighlightPen = New Pen(BrushForHighlight, GetHighlightedPenWidth(LineWidth, ZoomRatio))
        End If

        GraphicalDisplayGraphics.DrawPath(HighlightPen, ScaledPath)

        If BrushForHighlight IsNot Nothing Then HighlightPen.Dispose()

        ScaledPath.Dispose()

    End Sub

    ''' <summary>
    ''' Draws nothing when hidden. Otherwise it paints the mouse-over outline when
    ''' ShouldDrawHightlighted allows it.
    ''' </summary>
    Public Overrides Sub DrawHighlighted(Context As VeltaNoDictionary, GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, BackColor As System.Drawing.Color, Optional ConsiderScale As Boolean = True, Optional DrawingAreaOffSet As Point = Nothing, Optional BrushForHighlight As SolidBrush = Nothing, Optional SourceAngle As Integer = 0, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing)
        If Not Displayed Then Exit Sub
        If ShouldDrawHightlighted Then
            DrawMouseOver(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ConsiderScale, DrawingAreaOffSet, BrushForHighlight, SourceAngle, SourceScale, SourcePosition, MarginOffSet)
        End If
    End Sub

    ''' <summary>
    ''' Clears the cached definitions, pens and outline, so every line property is re-read on next
    ''' use. If the base reset returns False, it stops without touching this object's caches.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not (MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects)) Then Return False

        ' The cached style and width values are left in place but are recomputed, because their
        ' definitions are now Nothing.
        _CashedLineStylePropertyDefinition = Nothing
        _CashedLineWidthPropertyDefinition = Nothing
        If _CashedHighlightedPen IsNot Nothing Then _CashedHighlightedPen.Dispose()
        _CashedHighlightedPen = Nothing

        If _CashedPen IsNot Nothing Then _CashedPen.Dispose()
        _CashedPen = Nothing

        If _CashedDrawingPath IsNot Nothing Then _CashedDrawingPath.Dispose()
        _CashedDrawingPath = Nothing

        _DrawingLineColorPropertyDefinition = Nothing
        Return True
    End Function

    ''' <summary>
    ''' The changed definition is compared by reference with the three cached ones. The first match
    ''' is cleared and the graphical caches are reset; a definition that matches none changes
    ''' nothing here.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        Select Case ReferencePropertyDefinition Is _CashedLineStylePropertyDefinition
            Case True
                _CashedLineStylePropertyDefinition = Nothing
                ResetGraphicalCashes()
            Case False

                Select Case ReferencePropertyDefinition Is _CashedLineWidthPropertyDefinition
                    Case True
                        _CashedLineWidthPropertyDefinition = Nothing
                        ResetGraphicalCashes()
                    Case False
                        Select Case ReferencePropertyDefinition Is _DrawingLineColorPropertyDefinition
                            Case True
                                _DrawingLineColorPropertyDefinition = Nothing
                                ResetGraphicalCashes()
                        End Select
                End Select

        End Select
    End Sub

    ''' <summary>
    ''' Drops the pens and outline but keeps the property definitions, so style, width and colour
    ''' are not re-read from the class.
    ''' </summary>
    Public Overrides Function ResetGraphicalCashes(Optional SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) Then Return False
        If _CashedHighlightedPen IsNot Nothing Then _CashedHighlightedPen.Dispose()
        _CashedHighlightedPen = Nothing

        If _CashedPen IsNot Nothing Then _CashedPen.Dispose()
        _CashedPen = Nothing

        If _CashedDrawingPath IsNot Nothing Then _CashedDrawingPath.Dispose()
        _CashedDrawingPath = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Releases the GDI+ pens and path after the base has disposed; the fields are not set back to
    ''' Nothing.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
        If _CashedHighlightedPen IsNot Nothing Then _CashedHighlightedPen.Dispose()


        If _CashedPen IsNot Nothing Then _CashedPen.Dispose()


        If _CashedDrawingPath IsNot Nothing Then _CashedDrawingPath.Dispose()

    End Sub


    ''' <summary>
    ''' The point is snapped by the parent element first and then by the base rules applied to that
    ''' result. Without a parent element, it is returned unchanged.
    ''' </summary>
    Public Overrides Function GetPointSnappedToGrid(SourcePosition As Point, SnapStatus As GridSnapStatuses, GraphicalContext As VeltaNoDictionary, MouseOffSetWithMovedObjectPosition As Drawing.Point, Optional SkipExtendedAxisSnap As Boolean = False, Optional ByRef WasSnappedToExtendedAxis As Boolean = False) As Point
        If ParentGraphicalElement Is Nothing Then Return SourcePosition
        Dim NewSourcePosition = ParentGraphicalElement.GetPointSnappedToGrid(SourcePosition, SnapStatus, GraphicalContext, MouseOffSetWithMovedObjectPosition, SkipExtendedAxisSnap, WasSnappedToExtendedAxis)
        Return MyBase.GetPointSnappedToGrid(NewSourcePosition, SnapStatus, GraphicalContext, MouseOffSetWithMovedObjectPosition, SkipExtendedAxisSnap, WasSnappedToExtendedAxis)

    End Function

    ''' <summary>
    ''' Aims for three times the line width at this zoom, keeping the extra over the line width
    ''' between 4 and 10. Width 2 at zoom 1 gives 6, an extra of 4, which is kept. Width 10 gives
    ''' 30, an extra of 20, which is capped at 20. Width 1 gives 3, an extra of 2, which becomes an
    ''' absolute 4.
    ''' </summary>
    Public Shared Function GetHighlightedPenWidth(CurrentWidth As Single, ZoomRatio As Single) As Single
        Dim ReturnValue As Single = CInt(CurrentWidth * 3 * ZoomRatio)
        Select Case True
            Case ReturnValue - (CurrentWidth * ZoomRatio) < 4
                ReturnValue = 4
            Case ReturnValue - (CurrentWidth * ZoomRatio) > 10
                ReturnValue = ((CurrentWidth * ZoomRatio) + 10)
        End Select
        Return ReturnValue
    End Function


    ''' <summary>
    ''' Uses the session's last line colour, style and width. The style string is written straight
    ''' to the property definition, bypassing the enum setter.
    ''' </summary>
    Private Sub InitialiseLineProperties()

        MyClass.DrawingLineColor = Session.LastDrawingLineColor
        MyClass.Class(LineStyleName, True).SetValue(Me, Session.LastDrawingLineStyle, True, False)
        MyClass.LineWidth = Session.LastDrawingLineWidth
    End Sub

    ''' <summary>
    ''' Copies line style, width, fill, fill colour and line colour from another drawing object and
    ''' ignores other sources. An exception stops the remaining copies silently.
    ''' </summary>
    Public Overrides Sub FormatPainterPaste(SourceGraphicalObject As VeltaNoGraphicalObject)
        Try
            Dim NewSourceGraphicalObject = TryCast(SourceGraphicalObject, VeltaNoDrawingObject)
            If NewSourceGraphicalObject Is Nothing Then Exit Sub
            LineStyle = NewSourceGraphicalObject.LineStyle
            ' The getter returns the scaled width, while the setter stores an unscaled one. For
            ' example, a source storing 2 at scale 2 reads as 4, so the target stores 4.
            LineWidth = NewSourceGraphicalObject.LineWidth
            Fill = NewSourceGraphicalObject.Fill
            FillColor = NewSourceGraphicalObject.FillColor
            DrawingLineColor = NewSourceGraphicalObject.DrawingLineColor
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Construction points can only be deleted while the object is still being created.
    ''' </summary>
    Public Overrides Function CanDeleteConstructionPoint(ChildConstructionPoint As VeltaNoConstructionPoint) As Boolean
        If InCreation Then Return True
        Return False
    End Function

    Public Overrides Function GetFirstLevelDisplayedLabel() As String
        Return DisplayedLabel(False)
    End Function

    ''' <summary>
    ''' Runs on each value change of this object. It undoes a width below 1, records some line
    ''' properties in session settings, and finally clears all cached values.
    ''' </summary>
    Private Sub VeltaNoDrawingObject_ObjectValueChanged(SourceObject As VeltaNoObject, ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder) Handles MyBase.ObjectValueChanged
        If LineWidth < 1 Then
            Session.ShowMessage("Line segment width can not be less than 1.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
            Session.Undo(True)
        End If
        Dim ChangedProperty = TryCast(ValueHolder, VeltaNoProperty)
        If ChangedProperty IsNot Nothing Then
            ' A change to Scale resets the parent's caches including its children. Line colour,
            ' width and style changes store the raw value, read with GetValue(Me, False), in the
            ' named session setting.
            Select Case ChangedProperty.Name
                Case "Scale"
                    Me.Parent(False).ResetCashedValues(True)
                Case "Line color"
                    Session.GetSettingByName("LastDrawingColor").Value(True) = ValueHolder.GetValue(Me, False)
                Case "Line width"
                    Session.GetSettingByName("LastDrawingLineWidth").Value(True) = ValueHolder.GetValue(Me, False)
                Case "Line Style"
                    Session.GetSettingByName("LastDrawingLineStyle").Value(True) = ValueHolder.GetValue(Me, False)
            End Select
        End If
        ' Runs for every value change, including ones not matched above, so all cached line
        ' values, pens and the outline are rebuilt on next use.
        Me.ResetCashedValues(True)
    End Sub
End Class
