' Represents a cable crossing on a wiring drawing. It is a narrow outline drawn from the block's
' origin to a second end point, and it finds the wire connections whose segments cross that line
' and ties them to the linked cable. FlagConnectionsUnderItself and UpdateWires intersect the
' indicator's segment with every connection of the top-level parent and sort the hits. They then
' either mark each connection and move its wire text to the crossing point, or implement it in the
' cable. Property values, the outline path and the pen are cached in fields and rebuilt after
' ResetCashedValues or ResetGraphicalCashes, so the crossing list must be filled before the path
' is rebuilt for twisted-group cross lines to appear. Save swaps the end point for a default
' length and RestoredSavedSubStructure puts the remembered position back, so the two calls must
' come in pairs.
#Region "Imports"

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

#End Region

''' <summary>
''' All geometry is relative to the block's Position, taken as the origin, with Point1 as the far
''' end. Point1's stored position is rotated by minus InducedAngle before the outline and the
''' displayed area are computed from it.
''' </summary>
Public Class VeltaNoCableIndicator
    Inherits VeltaNoWorkBlock

#Region "Constructors"
    '--------------------------------------------------------------------------------------------------------------------------------------
    '--------------------------------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        ' A blank instance only gets the crossing dictionary: no validation, no construction point
        ' and no change event. Point1 can then only come from ConstructionPoints through the lazy
        ' getter.
        MyBase.New(BlankCreationFlag)

        _ConnectionsPassingUnder = New VeltaNoDictionary
    End Sub
    '--------------------------------------------------------------------------------------------------------------------------------------   
    '--------------------------------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal ParentGraphicalElement As VeltaNoGraphicalElement, _
                   ByVal SubObjects As List(Of VeltaNoGraphicalObject), _
                   ByVal ContextGraphicalElement As VeltaNoGraphicalElement, _
                   Optional ByVal GraphicalBlockClassName As String = "Cable indicator", _
                    Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False)
        ' The base is always called with the same trailing arguments (True, "", Nothing, Nothing),
        ' whatever the caller passes.
        MyBase.New(ParentGraphicalElement, SubObjects, ContextGraphicalElement, _
                   GraphicalBlockClassName, IsSystem, [ReadOnly], True, "", Nothing, Nothing)

        ' The dictionary is created before validation, so the drawing and twisted-group code find
        ' an empty collection rather than Nothing even when creation fails.
        _ConnectionsPassingUnder = New VeltaNoDictionary

        ' Creation needs at least one line segment among SubObjects. On failure _CreationError is
        ' set and the method leaves before any end point or change event is produced.
        If Not AreCreationSubObjectsCompatibleWithCableIndicator(SubObjects) Then
            _CreationError = True : Exit Sub
        End If

        'graphical points
        'First point is always (0;0) in relative coordinates
        _CashedPoint1 = New VeltaNoConstructionPoint(Me, "Construction Point", 0, 3000, True, False, False)

        ' A derived class passes FromDerivedClass to stop here: the point exists, but the
        ' top-level change event is left for it to raise.
        If FromDerivedClass Then Exit Sub

        ' Notifies the top-level parent once creation succeeded, which requires
        ' ParentGraphicalElement to have a top-level parent.
        ParentGraphicalElement.TopLevelParentGraphicalElement.RaiseEvent_ObjectValueChanged(Nothing)
    End Sub
    '--------------------------------------------------------------------------------------------------------------------------------------
    ' Check if the objects passed as parameters are compatible with a cable indicator.
    '--------------------------------------------------------------------------------------------------------------------------------------   
    Private Function AreCreationSubObjectsCompatibleWithCableIndicator(ByVal SubObjects As List(Of VeltaNoGraphicalObject)) As Boolean
        ' Only the presence of a line segment matters. The loop stops at the first one, and the
        ' segment itself is not used afterwards.
        Dim LineSegment As VeltaNoLineSegmentObject = Nothing
        For Each GraphicalObject As VeltaNoGraphicalObject In SubObjects
            LineSegment = TryCast(GraphicalObject, VeltaNoLineSegmentObject)
            If LineSegment IsNot Nothing Then Exit For
        Next
        If LineSegment Is Nothing Then
            ' Chr(13) & Chr(10) appears twice, leaving a blank line between the two sentences of
            ' the error message.
            VeltaNoGlobalStuff.Session.ShowMessage("One line segment must be used to create a cable indicator." & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "Cable indicator creation cancelled.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            Return True
        End If
    End Function
#End Region

#Region "Electrical Connections"

#Region "Connection points"
    ''' <summary>
    ''' Holds the far end of the indicator. It is set by the main constructor or found lazily, and
    ''' cleared by both reset methods.
    ''' </summary>
    Dim _CashedPoint1 As VeltaNoConstructionPoint
    Public ReadOnly Property Point1() As VeltaNoConstructionPoint
        Get
            If _CashedPoint1 Is Nothing Then
                ' The far end is the second entry of ConstructionPoints. With zero or one entry
                ' the property returns Nothing, and members that dereference Point1 then throw;
                ' InducedAngle and GetDisplayedArea catch that and fall back to defaults.
                If ConstructionPoints.Count > 1 Then _CashedPoint1 = CType(ConstructionPoints.List(1), VeltaNoConstructionPoint)
            End If
            Return _CashedPoint1
        End Get
    End Property
    '
    Dim _LengthCashed As Boolean = False
    Dim _CashedLength As Double
    Private ReadOnly Property Length() As Double
        Get
            If Not _LengthCashed Then
                ' Euclidean distance of Point1's stored position from the origin. For example, (0,
                ' 3000) gives 3000 and (1800, 2400) also gives 3000. The value stays cached until
                ' a reset clears _LengthCashed.
                _CashedLength = Math.Sqrt((Point1.StoredPosition.X ^ 2) + (Point1.StoredPosition.Y) ^ 2)
                _LengthCashed = True
            End If
            Return _CashedLength
        End Get
    End Property
    '
    Public ReadOnly Property MostTopLeftPoint() As VeltaNoConstructionPoint
        Get
            ' Chooses between the two ends by comparing their Index values within the top-level
            ' parent. A tie returns Point1.
            If Position.Index(TopLevelParentGraphicalElement) <= Point1.Index(TopLevelParentGraphicalElement) Then
                Return Point1
            Else
                Return Position
            End If
        End Get
    End Property
#End Region

#End Region

#Region "Properties"
    ''' <summary>
    ''' The cached definition reference doubles as the valid flag for _CashedWidth. While it is
    ''' Nothing, the next read fetches "Width" from the class and converts it with CInt.
    ''' </summary>
    Dim _CashedWidthPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Dim _CashedWidth As Integer
    Public Property Width() As Integer
        Get
            ' Reading the definition and converting its value happen together, so a reset or
            ' UpdateCashedProperty only has to drop the reference.
            If _CashedWidthPropertyDefinition Is Nothing Then
                _CashedWidthPropertyDefinition = [Class].Item("Width", True)
                _CashedWidth = CInt(_CashedWidthPropertyDefinition.GetValue(Me, True))
            End If
            Return _CashedWidth
        End Get
        Set(ByVal value As Integer)
            ' The value is written back as text and the definition is dropped, so the next read
            ' returns what the class stores, not the argument.
            [Class].Item("Width", True).SetValue(Me, value.ToString, True, False)
            _CashedWidthPropertyDefinition = Nothing
        End Set
    End Property
    '
    Public Overrides ReadOnly Property CanScale As Boolean
        Get
            ' Scaling is refused for this block. LineWidth and DrawingPen still apply the block's
            ' scale factors to the line thickness.
            Return False
        End Get
    End Property
    Protected Overrides ReadOnly Property DrawConnectionPoints As Boolean
        Get
            Return True
        End Get
    End Property
    '
    Dim _InducedAngleCashed As Boolean = False
    Dim _CashedInducedAngle As Integer
    Public Property InducedAngle() As Integer
        Get
            Try
                If Not _InducedAngleCashed Then
                    ' The helper's result for the fixed horizontal reference (2000, 0) against
                    ' Point1 is offset by -270. For example, a result of 270 gives 0 and 300 gives
                    ' 30. The value feeds the rotations used by the outline, the displayed area
                    ' and the cross lines.
                    _CashedInducedAngle = CInt(VeltaNoGraphicalObject.GetAngleBetweenLines(New Point(2000, 0), Nothing, Point1.StoredPosition, False)) - 270
                End If
                Return _CashedInducedAngle
            Catch ex As Exception
                ' Any failure, such as Point1 being Nothing, yields an induced angle of 0 instead
                ' of an exception.
                Return 0
            End Try
        End Get
        Set(ByVal Value As Integer)
            'do nothing, value is always rerererenced to the cable
        End Set
    End Property
    '
    Dim _CashedGraphicsPath As GraphicsPath = Nothing
    Private ReadOnly Property GraphicsPath() As GraphicsPath
        Get
            ' Built once by GetGraphicsPath and kept until a reset disposes it. Draw, DrawSelected
            ' and GetExportedObjects clone it before transforming, so this copy stays in the
            ' indicator's own frame.
            If _CashedGraphicsPath Is Nothing Then _CashedGraphicsPath = GetGraphicsPath()
            Return _CashedGraphicsPath
        End Get
    End Property
    '
    Dim _CashedDrawingPen As Pen = Nothing
    Private ReadOnly Property DrawingPen(Optional ByVal ZoomRatio As Single = 1.0!) As Pen
        Get
            If _CashedDrawingPen Is Nothing Then
                ' Colour and dash style are fixed when the pen is first created. A later LineStyle
                ' change takes effect only after a reset disposes this pen.
                _CashedDrawingPen = New Pen(DrawingLineColor, LineWidth)
                Select Case LineStyle
                    Case VeltaNoDrawingObject.LineStyles.Axis
                        ' GDI+ measures dash pattern entries in multiples of the pen width. Axis
                        ' therefore draws dash 12, gap 2, dash 4, gap 2 widths, and Dotted draws 4
                        ' on, 2 off.
                        _CashedDrawingPen.DashPattern = New Single() {12, 2, 4, 2}
                        _CashedDrawingPen.DashStyle = DashStyle.Custom
                        _CashedDrawingPen.DashCap = DashCap.Round
                    Case VeltaNoDrawingObject.LineStyles.Dotted
                        _CashedDrawingPen.DashPattern = New Single() {4, 2}
                        _CashedDrawingPen.DashStyle = DashStyle.Custom
                        _CashedDrawingPen.DashCap = DashCap.Round
                    Case Else
                        _CashedDrawingPen.DashStyle = DashStyle.Solid
                End Select
                _CashedDrawingPen.StartCap = LineCap.Round
                _CashedDrawingPen.EndCap = LineCap.Round
            End If
            Dim Scale As Single
            Scale = GetCombinedScales(False)
            ' The width is recomputed on every call as LineWidth times combined scale times zoom,
            ' converted with CInt. For example, 4 × 1 × 0.5 gives 2, and 3 × 1 × 0.5 = 1.5 rounds
            ' to 2. The single shared pen keeps the width from the most recent call.
            _CashedDrawingPen.Width = CInt(LineWidth * Scale * ZoomRatio)
            Return _CashedDrawingPen
        End Get
    End Property
    '
    Dim _CashedLineStylePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Dim _CashedLineStyle As VeltaNoDrawingObject.LineStyles
    Public Property LineStyle() As VeltaNoDrawingObject.LineStyles
        Get
            If _CashedLineStylePropertyDefinition Is Nothing Then
                _CashedLineStylePropertyDefinition = [Class].Item("Line Style", True)
                ' Only the texts "Dotted" and "Axis" are recognised. Any other stored text reads
                ' as Plain.
                Select Case _CashedLineStylePropertyDefinition.GetValue(Me, True)
                    Case "Dotted" : _CashedLineStyle = VeltaNoDrawingObject.LineStyles.Dotted
                    Case "Axis" : _CashedLineStyle = VeltaNoDrawingObject.LineStyles.Axis
                    Case Else : _CashedLineStyle = VeltaNoDrawingObject.LineStyles.Plain
                End Select
            End If
            Return _CashedLineStyle
        End Get
        Set(ByVal value As VeltaNoDrawingObject.LineStyles)
            ' Writes the same three texts the getter recognises, so every enum value other than
            ' Dotted and Axis is saved as "Plain".
            Select Case value
                Case VeltaNoDrawingObject.LineStyles.Dotted : [Class].Item("Line Style", True).SetValue(Me, "Dotted", True, False)
                Case VeltaNoDrawingObject.LineStyles.Axis : [Class].Item("Line Style", True).SetValue(Me, "Axis", True, False)
                Case Else : [Class].Item("Line Style", True).SetValue(Me, "Plain", True, False)
            End Select
            ' Dropping the definition makes the next read reparse the stored text; the cached pen
            ' is not touched here.
            _CashedLineStylePropertyDefinition = Nothing
        End Set
    End Property
    '
    Dim _CashedLineWidthPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Dim _CashedLineWidth As Integer
    Public Property LineWidth() As Integer
        Get
            If _CashedLineWidthPropertyDefinition Is Nothing Then
                _CashedLineWidthPropertyDefinition = [Class].Item("Line width", True)
                ' The stored width is multiplied by this block's Scale(1.0!) and then clamped to
                ' at least 1. For example, stored 2 with scale 0.2 gives CInt(0.4) = 0, raised to
                ' 1; stored 3 with scale 2 gives 6.
                _CashedLineWidth = CInt(CInt(_CashedLineWidthPropertyDefinition.GetValue(Me, True)) * Scale(1.0!))
                If _CashedLineWidth < 1 Then _CashedLineWidth = 1
            End If
            Return _CashedLineWidth
        End Get
        Set(ByVal value As Integer)
            [Class].Item("Line width", True).SetValue(Me, value.ToString, True, False)
            ' This assignment is overwritten on the next read, because clearing the definition
            ' forces the scaled recomputation. Setting 3 with scale 2 therefore reads back as 6.
            _CashedLineWidth = value
            _CashedLineWidthPropertyDefinition = Nothing
        End Set
    End Property
#End Region

#Region "Angle"
    Public Overrides Property Angle(Optional ByVal ChildConnectionPoint As VeltaNoConnectionPoint = Nothing) As Integer
        Get
            ' With no child point the induced angle is added on top of the base angle. For
            ' example, base 90 and induced 30 give 120. Child connection points get the base angle
            ' alone.
            If ChildConnectionPoint Is Nothing Then Return MyBase.Angle(Nothing) + InducedAngle Else Return MyBase.Angle(Nothing)
        End Get
        Set(ByVal Value As Integer)
            ' The value goes to the base unchanged and the child argument is ignored. Reading back
            ' with no child point returns the stored value plus InducedAngle.
            MyBase.Angle(Nothing) = Value
        End Set
    End Property
#End Region

#Region "Represented cable"
    Public ReadOnly Property RepresentedCable() As VeltaNoCable
        Get
            ' Nothing when no work object is represented or when it is not a cable. Most cabling
            ' members below stop early or do nothing in that case.
            Return TryCast(RepresentedWorkObject, VeltaNoCable)
        End Get
    End Property
#End Region

#Region "Saving process management"
    ''' <summary>
    ''' Shared by every indicator: one slot holds the far-end position between Save and
    ''' RestoredSavedSubStructure. Saving two indicators before restoring would make the first one
    ''' restore the second one's position.
    ''' </summary>
    Public Shared Property TemporaryStoredPoint1Position As Point
#End Region

#Region "Draw"
    '
    Private ReadOnly Property ConnectionsPassingUnder() As VeltaNoDictionary
        Get
            ' Connections found crossing the indicator, filled only by FlagConnectionsUnderItself
            ' and read by the twisted-group and insertion code.
            Return _ConnectionsPassingUnder
        End Get
    End Property
    '
    Private _ConnectionsPassingUnder As VeltaNoDictionary
    '
    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As System.Drawing.Color, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1.0!, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        'initialize context
        Dim GraphicalElementContextGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)

        'return if cearteing block
        If InCreation() Then Exit Sub

        'return if not printable
        If Not Printable AndAlso VeltaNoGlobalStuff.DrawForPrint Then Exit Sub

        'make the drawing smoother
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        'draw line
        'port vector
        'draw the line
        Dim TmpGraphicsPath As GraphicsPath = CType(GraphicsPath.Clone, GraphicsPath)
        ' Context angle and position place the cloned outline in the drawing context.
        ' SourcePosition is then added as an extra shift.
        Dim ContextAngle As Integer = GetContextAngle(Context, False, False)
        Dim ContextPosition As Point = GetContextPosition(Context, False, 0)
        'offset position
        ContextPosition.Offset(SourcePosition)

        Dim ContextScale As Single
        ' ContextScale is filled by reference here and then used for the path transform together
        ' with ZoomRatio.
        GetScaleFactors(Context, ZoomRatio, ContextScale, ConsiderScale)
        ' The area offset is divided by the zoom before being passed on. For example, (200, 100)
        ' at zoom 2 becomes (100, 50).
        Dim TmpOriginDrawingAreaOffset As Point = New Point(CInt(DrawingAreaOffSet.X / ZoomRatio), CInt(DrawingAreaOffSet.Y / ZoomRatio))
        ' Uses the clone, so the cached outline is never transformed in place.
        Dim TmpGraphicsPath2 As GraphicsPath = GetScaledAndTranslatedPath(TmpGraphicsPath, ContextScale, ZoomRatio, ContextAngle, ContextPosition, TmpOriginDrawingAreaOffset)

        'Apply offset for margins computing
        TmpGraphicsPath2 = GetPathOffSetted(TmpGraphicsPath2, ZoomRatio * GraphicalElementContextGraphicalElement.Scale(1.0!), MarginOffSet)

        'draw
        GraphicalDisplayGraphics.DrawPath(DrawingPen(ZoomRatio), TmpGraphicsPath2)

        'dispose
        TmpGraphicsPath2.Dispose()

        ' The base drawing runs after the outline, so anything it paints lands on top of the line.
        MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
    End Sub
    '
    Protected Overrides Function GetDisplayedArea() As Rectangle
        ' The box spans the origin and the rotated far end. It is widened by the line width
        ' horizontally and then padded by 50 on every side.
        Try
            Dim MinX, MinY, MaxX, MaxY As Integer
            ' Rotating by minus InducedAngle puts the far end in the same frame the outline is
            ' built in.
            Dim TmpPoint1LastPosition As Point = VeltaNoGraphicalObject.GetRotatedPoint(Point1.StoredPosition, -InducedAngle)

            If TmpPoint1LastPosition.X > 0 Then
                'point 1 is positive
                MinX = 0 : MaxX = TmpPoint1LastPosition.X
            Else
                MinX = TmpPoint1LastPosition.X : MaxX = 0
            End If

            If TmpPoint1LastPosition.Y > 0 Then
                'point 1 is positive
                MinY = 0 : MaxY = TmpPoint1LastPosition.Y
            Else
                MinY = TmpPoint1LastPosition.Y : MaxY = 0
            End If

            Dim TmpRectangle As New Rectangle

            ' Each axis runs from the smaller to the larger of 0 and the end coordinate, so the
            ' width and height are never negative.
            TmpRectangle.X = MinX : TmpRectangle.Y = MinY : TmpRectangle.Width = MaxX - MinX : TmpRectangle.Height = MaxY - MinY

            'take the width of the line in consideration: multiply by two and add one pixel (antialiasing)
            Dim WidthRadius As Integer
            WidthRadius = CInt(Width / 2)
            ' Only the horizontal extent gets the line width. For example, an end at (0, 3000)
            ' with Width 100 gives X -50 and width 100; after the margin the box is X -100, Y -50,
            ' width 200, height 3100.
            TmpRectangle.X = TmpRectangle.X - WidthRadius : TmpRectangle.Width = TmpRectangle.Width + Width

            'add an arbitrary margin to consider the selected area of the port
            TmpRectangle.X = TmpRectangle.X - 50 : TmpRectangle.Y = TmpRectangle.Y - 50 : TmpRectangle.Width = TmpRectangle.Width + 100 : TmpRectangle.Height = TmpRectangle.Height + 100

            Return TmpRectangle
        Catch ex As Exception
            ' Any failure, such as a missing Point1, falls back to a 100 by 100 box at the origin.
            Return New Rectangle With {.Width = 100, .Height = 100}
        End Try
    End Function
    '
    Public Overrides Sub DrawSelected(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal ForActiveView As Boolean, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1.0!, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        'return if hidden
        If Not Displayed Then Exit Sub

        'draw the rest
        MyBase.DrawSelected(Context, GraphicalDisplayGraphics, ZoomRatio, BackColor, ForActiveView, DrawingAreaOffSet, DrawParentGrouping, DrawConstructionPoints, ConsiderScale, SourceAngle, SourceScale, SourcePosition, MarginOffSet)

        'initialize context
        Dim GraphicalElementContextGraphicalElement As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)

        'make the drawing smoother
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        'draw line
        'port vector
        'draw the line
        Dim TmpGraphicsPath As GraphicsPath = CType(GraphicsPath.Clone, GraphicsPath)

        'get path offset
        Dim ContextAngle As Integer = GetContextAngle(Context, False, False)
        Dim ContextPosition As Point = GetContextPosition(Context, False, 0)
        'offset position
        ContextPosition.Offset(SourcePosition)

        Dim ContextScale As Single
        GetScaleFactors(Context, ZoomRatio, ContextScale, ConsiderScale)
        Dim TmpOriginDrawingAreaOffset As Point = New Point(CInt(DrawingAreaOffSet.X / ZoomRatio), CInt(DrawingAreaOffSet.Y / ZoomRatio))
        Dim TmpGraphicsPath2 As GraphicsPath = GetScaledAndTranslatedPath(TmpGraphicsPath, ContextScale, ZoomRatio, ContextAngle, ContextPosition, TmpOriginDrawingAreaOffset)

        'Apply offset for margins computing
        TmpGraphicsPath2 = GetPathOffSetted(TmpGraphicsPath2, ZoomRatio * GraphicalElementContextGraphicalElement.Scale(1.0!), MarginOffSet)

        GraphicalDisplayGraphics.DrawPath(DrawingPen(ZoomRatio), TmpGraphicsPath2)
        ' The normal line is drawn first and the selection contour over the same transformed path,
        ' so the contour stays visible on top.
        GraphicalDisplayGraphics.DrawPath(SelectedContourPen(BackColor, ZoomRatio), TmpGraphicsPath2)

        'dispose
        TmpGraphicsPath2.Dispose()
    End Sub
#End Region

#Region "Reset cash"
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' When the base reports no reset, this object is left untouched. The shared
        ' AlreadyResetObjects set is passed down unchanged.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False

        ' Clears every local cache so each lazy getter reads fresh values. Pen and path are
        ' disposed before being dropped, releasing their GDI+ resources.
        _CashedDisplayedArea = Nothing

        _LengthCashed = False
        _CashedPoint1 = Nothing
        _CashedStoredPosition = Nothing
        _CashedWidthPropertyDefinition = Nothing
        ' The next GraphicsPath read rebuilds the outline, including cross lines from the current
        ' ConnectionsPassingUnder.
        If _CashedGraphicsPath IsNot Nothing Then _CashedGraphicsPath.Dispose() : _CashedGraphicsPath = Nothing
        If _CashedDrawingPen IsNot Nothing Then _CashedDrawingPen.Dispose() : _CashedDrawingPen = Nothing
        _InducedAngleCashed = False
        _CashedLineWidthPropertyDefinition = Nothing
        _CashedLineStylePropertyDefinition = Nothing

        Return True
    End Function
    '
    Public Overrides Function ResetGraphicalCashes(Optional ByVal SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' Clears exactly the same fields as ResetCashedValues, so a change to either method needs
        ' the same change in the other.
        If Not MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) Then Return False

        _CashedDisplayedArea = Nothing

        _LengthCashed = False
        _CashedPoint1 = Nothing
        _CashedStoredPosition = Nothing
        _CashedWidthPropertyDefinition = Nothing
        If _CashedGraphicsPath IsNot Nothing Then _CashedGraphicsPath.Dispose() : _CashedGraphicsPath = Nothing
        If _CashedDrawingPen IsNot Nothing Then _CashedDrawingPen.Dispose() : _CashedDrawingPen = Nothing
        _InducedAngleCashed = False
        _CashedLineWidthPropertyDefinition = Nothing
        _CashedLineStylePropertyDefinition = Nothing

        Return True
    End Function
    '
    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)

        ' Definitions are compared by reference. A change to one property drops only that
        ' property's cache, and the pen and path stay until a full reset.
        If ReferencePropertyDefinition Is _CashedWidthPropertyDefinition Then _CashedWidthPropertyDefinition = Nothing
        If ReferencePropertyDefinition Is _CashedLineWidthPropertyDefinition Then
            _CashedLineWidthPropertyDefinition = Nothing
        End If
        If ReferencePropertyDefinition Is _CashedLineStylePropertyDefinition Then _CashedLineStylePropertyDefinition = Nothing
    End Sub
#End Region

#Region "Upgrade process"
    Public Overrides Sub Upgrade()
        ' Runs the conversion only when the root object asks for this upgrade step. The base
        ' Upgrade runs in every case afterwards.
        If RootObject.ShouldUpgrade("1.2.22") Then
            'transform All construction points into connection points, and delete all line segments
            For I As Integer = ConstructionPoints.Count - 1 To 0 Step -1
                ' The walk goes backwards so that deleting an entry does not shift the ones not
                ' yet visited. Each plain construction point is replaced by a connection point at
                ' the same stored position.
                Dim TmpConstructionPoint As VeltaNoConstructionPoint = TryCast(ConstructionPoints.List(I), VeltaNoConstructionPoint)
                Dim TmpConnectionPoint As VeltaNoConnectionPoint = TryCast(ConstructionPoints.List(I), VeltaNoConnectionPoint)
                If TmpConnectionPoint Is Nothing AndAlso TmpConstructionPoint IsNot Nothing Then
                    TmpConnectionPoint = New VeltaNoConnectionPoint(Me, TmpConstructionPoint.StoredPosition.X, TmpConstructionPoint.StoredPosition.Y, True, False, False, False)
                    TmpConstructionPoint.DeleteObject(True, False, True, False)
                End If
            Next
            ' Line segment children are deleted, again walking backwards over the list.
            For I As Integer = ChildrenGraphicalObjects.Count - 1 To 0 Step -1
                Dim TmpLineSegment As VeltaNoLineSegmentObject = TryCast(ChildrenGraphicalObjects.List(I), VeltaNoLineSegmentObject)
                If TmpLineSegment IsNot Nothing Then TmpLineSegment.DeleteObject(True, False, True, False)
            Next
            'delete all extra connection points (number of objects 1,x -> 1,11)
            For I As Integer = ConnectionPoints.Count - 1 To 2 Step -1
                ' Entries from index 2 upward that are connection points are deleted, leaving at
                ' most the first two.
                Dim TmpConnectionPoint As VeltaNoConnectionPoint = TryCast(ConstructionPoints.List(I), VeltaNoConnectionPoint)
                If TmpConnectionPoint IsNot Nothing Then TmpConnectionPoint.DeleteObject(True, False, True, False)
            Next
        End If

        MyBase.Upgrade()
    End Sub
#End Region

#Region "Graphics path"
    '
    Public Function GetGraphicsPath() As GraphicsPath
        'return a cicrle
        Dim TmpGraphicsPath As New GraphicsPath

        'calculate width radius
        Dim WidthRadius As Integer
        ' Half the line width is the radius of both end arcs.
        WidthRadius = CInt(Width / 2)

        'toggle start and end point
        Dim TmpPoint1LastPosition As Point = VeltaNoGraphicalObject.GetRotatedPoint(Point1.StoredPosition, -InducedAngle)

        'rotate to the induced angle
        Dim StartAngle As Single = 180
        ' SweepAngle holds the start angle and StartAngle holds the sweep. The first arc starts at
        ' 0 degrees and sweeps 180, the lower half of its ellipse.
        Dim SweepAngle As Single = 0

        Dim TmpRectangle As Rectangle
        ' The first arc's square sits just above the origin. For Width 100 it is (-50, -100, 100,
        ' 100), so the arc runs from (50, -50) through (0, 0) to (-50, -50).
        TmpRectangle.X = -WidthRadius : TmpRectangle.Y = -Width : TmpRectangle.Width = Width : TmpRectangle.Height = TmpRectangle.Width

        'first half circle
        TmpGraphicsPath.AddArc(TmpRectangle, SweepAngle, StartAngle)

        'second "half" circle
        SweepAngle = 180 - SweepAngle
        ' The second square starts at the far end's Y. For Y 3000 the arc from 180 to 360 degrees
        ' runs from (-50, 3050) through (0, 3000) to (50, 3050). AddArc joins it to the first arc
        ' with a straight side, and CloseFigure adds the other side.
        TmpRectangle.Y = TmpPoint1LastPosition.Y
        TmpGraphicsPath.AddArc(TmpRectangle, SweepAngle, StartAngle)

        'close figure
        TmpGraphicsPath.CloseFigure()

        'Add twisted group cross lines
        Dim WireGroups As List(Of List(Of Point))
        ' Cross lines come back relative to the indicator origin in the unrotated frame. They are
        ' turned by minus InducedAngle below to match the outline.
        WireGroups = GetTwistedGroupsCrossLines()

        ' With no twisted groups the path is only the closed outline.
        If WireGroups.Count > 0 Then
            Using TmpTwistedGroupCrossLinesLines As New GraphicsPath
                For Each Wiregroup As List(Of Point) In WireGroups
                    'Traverse the list in couples (index 0 and 1 are the first couple)
                    For I As Integer = 2 To Wiregroup.Count - 1
                        Dim TmpPosition1 As Point = Wiregroup.Item(I - 2)
                        Dim TmpPosition2 As Point = Wiregroup.Item(I)
                        ' Each line is its own figure, so separate cross lines are never joined to
                        ' each other or to the outline.
                        TmpTwistedGroupCrossLinesLines.StartFigure()
                        TmpTwistedGroupCrossLinesLines.AddLine(TmpPosition1, TmpPosition2)
                        TmpTwistedGroupCrossLinesLines.CloseFigure()
                    Next
                Next

                Using TmpMatrix As New Matrix
                    TmpMatrix.Rotate(-InducedAngle)
                    TmpTwistedGroupCrossLinesLines.Transform(TmpMatrix)
                    TmpGraphicsPath.AddPath(TmpTwistedGroupCrossLinesLines, False)
                End Using
            End Using
        End If

        'return
        Return TmpGraphicsPath
    End Function
#End Region

#Region "Mapping"
    '
    Protected Overrides Function MapConnectionPortGroups(ByVal LinkedWorkBlock As VeltaNoWorkBlock, ByVal ParentContextualLink As VeltaNoRelationalLink, Optional ByRef OverrideItemStructure As OverrideItemStructureStatuses = OverrideItemStructureStatuses.Undefined) As Boolean
        ' Port-group mapping is skipped for this block and reported as success.
        Return True
    End Function
    Protected Overrides Function MapConnectionPorts(ByVal LinkedWorkBlock As VeltaNoWorkBlock, ByVal ParentContextualLink As VeltaNoRelationalLink, Optional ByRef OverrideItemStructure As OverrideItemStructureStatuses = OverrideItemStructureStatuses.Undefined) As Boolean
        ' Port mapping is skipped as well and also reported as success.
        Return True
    End Function
#End Region

#Region "Wires update"
    '
    Public Function FlagConnectionsUnderItself(Optional ByVal AlreadyUpdatedConnections As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        ' Clears caches including children first, so the intersection test uses current positions.
        Try
            'reset cashed values
            ResetCashedValues(True)

            'create dictionary if necessary
            If AlreadyUpdatedConnections Is Nothing Then AlreadyUpdatedConnections = New VeltaNoDictionary

            'optimize for library items
            If IsInLibrary() Then Return AlreadyUpdatedConnections
            ' Library items and root objects return the input dictionary, or a new empty one,
            ' without touching any connection.
            If IsRootObject() Then Return AlreadyUpdatedConnections

            'return if not in associated work object
            If RepresentedCable Is Nothing Then ProcessEquipotentials(Nothing)

            'detect all connections passing through the indicator
            'get the connections that intersect the line segment in a dictionary with the intersection point as value (so that the sort should be simpler)
            Dim ConnectionsWithIntersections As List(Of VeltaNoConnection) = New List(Of VeltaNoConnection)
            ' Keeps the first intersection found per connection. The list keeps the hits for
            ' sorting.
            Dim IntersectionPoints As Dictionary(Of VeltaNoConnection, Point) = New Dictionary(Of VeltaNoConnection, Point)
            For Each Connection As VeltaNoConnection In TopLevelParentGraphicalObject.ConnectionList
                Dim tmp_IntersectionPoint As Point
                ' The indicator's segment runs from Point1 to its own context position; each
                ' connection's segment runs from its displayed position to its Point1, both taken
                ' in the top-level parent.
                If VeltaNoGraphicalElement.FindLinesIntersection(Point1.GetContextPosition(Point1.GetNaturalGraphicalContext(Nothing, Nothing), False, 0), _
                                                           GetContextPosition(GetNaturalGraphicalContext(Nothing, Nothing), False, 0), _
                                                           Connection.DisplayedPosition(TopLevelParentGraphicalObject, False, True, 0), _
                                                           Connection.Point1.Item(TopLevelParentGraphicalObject, False, True, 0), _
                                                           tmp_IntersectionPoint) Then
                    If Not IntersectionPoints.ContainsKey(Connection) Then IntersectionPoints.Add(Connection, tmp_IntersectionPoint)
                    ConnectionsWithIntersections.Add(Connection)
                End If
            Next

            'recreate tmp_ConnectionsPassingUnder
            ConnectionsPassingUnder.Clear()

            ' Connections are processed in the order chosen by
            ' SortConnectionsBasedOnGraphicalPosition.
            For Each Connection As VeltaNoConnection In VeltaNoConnection.SortConnectionsBasedOnGraphicalPosition(ConnectionsWithIntersections).List
                Dim IntersectionPoint As Point
                If IntersectionPoints.ContainsKey(Connection) Then IntersectionPoint = IntersectionPoints(Connection)
                ' An intersection equal to (0, 0) counts as empty. Such a connection is neither
                ' flagged nor listed, but it is still reset and returned.
                If Not IntersectionPoint.IsEmpty Then
                    'flag
                    Connection.UnderCableRepresentationBlock = Me
                    ' Each crossing connection points back to this block, and its wire text is
                    ' moved to the crossing point.
                    Connection.MoveWireTextToPoint(TopLevelParentGraphicalObject, IntersectionPoint, Me)
                    ConnectionsPassingUnder.Add(Connection, "")
                End If

                'reset reference thumbnail to regenerate it
                Connection.ResetCashedValues(False)

                ' The connection is recorded in the returned dictionary so the caller can tell
                ' which connections this call already handled.
                If Not AlreadyUpdatedConnections.ContainsKey(Connection.ID) Then AlreadyUpdatedConnections.Add(Connection, "")
            Next
        Catch ex As Exception
            ' Any exception discards the partial result and returns a new empty dictionary.
            ' ConnectionsPassingUnder keeps whatever was added before the failure.
            AlreadyUpdatedConnections = New VeltaNoDictionary
        End Try

        'return
        Return AlreadyUpdatedConnections
    End Function
    '
    Public Function UpdateWires(Optional ByVal AlreadyUpdatedConnections As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        'create dictionary if necessary
        If AlreadyUpdatedConnections Is Nothing Then AlreadyUpdatedConnections = New VeltaNoDictionary

        'return if in a library
        If IsInLibrary() Then Return AlreadyUpdatedConnections

        'return if root object
        If IsRootObject() Then Return AlreadyUpdatedConnections

        'return if not in associated work object
        If RepresentedCable Is Nothing Then ProcessEquipotentials(Nothing)

        'return if already being processed
        If Session.GetViewerStatusForFunctionCall("UpdateCabling", False, 1) > -1 Then Return AlreadyUpdatedConnections

        'detect all connections passing through the indicator
        'get the connections that intersect the line segment in a dictionary with the intersection point as value (so that the sort should be simpler)
        Dim ConnectionsWithIntersections As List(Of VeltaNoConnection) = New List(Of VeltaNoConnection)
        ' Same intersection search as FlagConnectionsUnderItself, but without flagging connections
        ' or moving their wire text.
        Dim IntersectionPoints As Dictionary(Of VeltaNoConnection, Point) = New Dictionary(Of VeltaNoConnection, Point)
        ' Resets only this object's caches, not its children's, before positions are read.
        ResetCashedValues(False)
        For Each Connection As VeltaNoConnection In TopLevelParentGraphicalObject.ConnectionList
            Dim tmp_IntersectionPoint As Point
            If VeltaNoGraphicalElement.FindLinesIntersection(Point1.GetContextPosition(Point1.GetNaturalGraphicalContext(Nothing, Nothing), False, 0), _
                                                       GetContextPosition(GetNaturalGraphicalContext(Nothing, Nothing), False, 0), _
                                                       Connection.DisplayedPosition(TopLevelParentGraphicalObject, False, True, 0), _
                                                       Connection.Point1.Item(TopLevelParentGraphicalObject, False, True, 0), _
                                                       tmp_IntersectionPoint) Then
                If Not IntersectionPoints.ContainsKey(Connection) Then IntersectionPoints.Add(Connection, tmp_IntersectionPoint)
                ConnectionsWithIntersections.Add(Connection)
            End If
        Next

        'Update sorted connections
        For Each Connection As VeltaNoConnection In VeltaNoConnection.SortConnectionsBasedOnGraphicalPosition(ConnectionsWithIntersections).List
            ' A connection missing from the map passes an empty point to ImplementInCableV2.
            Dim IntersectionPoint As Point
            If IntersectionPoints.ContainsKey(Connection) Then IntersectionPoint = IntersectionPoints(Connection)
            ' Each crossing connection is implemented in the represented cable with this indicator
            ' and its crossing point.
            Connection.ImplementInCableV2(RepresentedCable, AlreadyUpdatedConnections, IntersectionPoint, Me, False)

            'reset reference thumbnail to regenerate it
            Connection.ResetCashedValues(False)
        Next

        'update unsorted connections
        Dim CableAlreadyDesigned As Boolean = False
        ' Walks the indicator's own connection points. The walk ends at the first point that has
        ' any connected connection.
        For Each ConnectionPoint As VeltaNoConnectionPoint In ConnectionPoints.List
            'detect if one of the connections is already in the cable (assumes that the whole group is already in)
            Dim UniqueConnection As VeltaNoConnection = Nothing
            ' UniqueConnection is declared outside the loop, so after it ends it holds the last
            ' connection of this point, or stays Nothing when the point has none.
            For Each UniqueConnection In ConnectionPoint.GetConnectedConnections(False).Values
                For Each Wire As VeltaNoWire In UniqueConnection.AssociatedWires(Nothing).List
                    ' A wire whose top-most parent cable is the represented cable marks the whole
                    ' group as already in the cable.
                    If Wire.ParentCable.TopMostCable Is RepresentedCable Then
                        CableAlreadyDesigned = True
                        Exit For
                    End If
                Next
            Next

            'add cable if not implemented in it yet and connection point is empty
            If Not CableAlreadyDesigned AndAlso UniqueConnection IsNot Nothing Then
                ' When no wire of the group is in the cable yet, the last connection is
                ' implemented without a crossing point or indicator, and the group then counts as
                ' designed.
                UniqueConnection.ImplementInCableV2(RepresentedCable, AlreadyUpdatedConnections, Nothing, Nothing, True)
                CableAlreadyDesigned = True
            End If

            If CableAlreadyDesigned Then
                'skip all connection points that are in the group
                For Each UniqueConnection In ConnectionPoint.GetConnectedConnections(False).Values
                    ' All connections of this point are recorded as updated so callers skip them.
                    AlreadyUpdatedConnections.Add(UniqueConnection, "")
                Next
                Exit For
            End If

        Next

        'return
        Return AlreadyUpdatedConnections
    End Function
    '
    Public Overrides Sub LinkWithGraphicalBlock(ByVal GraphicalBlockBlockToLinkWith As VeltaNoGraphicalBlock)
        'overridden to detect if if links to a cable or simply to a connection of that cable
        Dim TmparentCableConnection As VeltaNoConnection = TryCast(GraphicalBlockBlockToLinkWith, VeltaNoConnection)

        ' Linking to a connection that represents a cable links this indicator to that cable as
        ' its work object instead of to the connection block.
        If TmparentCableConnection IsNot Nothing AndAlso TmparentCableConnection.RepresentedCable IsNot Nothing Then
            LinkWithWorkObject(TmparentCableConnection.RepresentedCable)
        Else
            MyBase.LinkWithGraphicalBlock(GraphicalBlockBlockToLinkWith)
        End If
    End Sub
    '
    Public Function GetGroupedConnections(ByVal ProcessedConnectionPoints As HashSet(Of String), ByRef AssociatedEquipotentials As VeltaNoGroupedConnectionsNetList, _
                                             Optional ByVal ProcessedConnections As List(Of VeltaNoConnection) = Nothing, _
                                             Optional ByVal FlowThrough As Boolean = True, _
                                             Optional ByRef ConnectedConnectionPorts As VeltaNoDictionary = Nothing) As List(Of VeltaNoConnection)
        'create dictionary if necessary
        If ProcessedConnections Is Nothing Then ProcessedConnections = New List(Of VeltaNoConnection)

        'return if not in associated work object
        If RepresentedCable Is Nothing Then Return ProcessedConnections

        ' Collects grouped connections through every other indicator linked to the same cable.
        ' This one is skipped, along with any invalid indicator.
        For Each LinkedWorkBlock As VeltaNoWorkBlock In RepresentedCable.LinkedWorkBlocks.List
            'skip self
            If LinkedWorkBlock Is Me Then Continue For

            'check that the indicator is a cable indicator
            Dim tmp_CableIndicator As VeltaNoCableIndicator = TryCast(LinkedWorkBlock, VeltaNoCableIndicator)
            If tmp_CableIndicator Is Nothing Then Continue For

            'check that the indicator is in a valid position
            If Not tmp_CableIndicator.IsValid(False, False) Then Continue For

            'process the routine for each of the points not yet processed (using new point - position dictionary)
            For Each TmpConnectionPoint As VeltaNoConnectionPoint In tmp_CableIndicator.ConnectionPoints.List
                ' ProcessedConnectionPoints is passed on to the callee, so IDs added there are
                ' skipped on later points and indicators.
                If Not ProcessedConnectionPoints.Contains(TmpConnectionPoint.ID) Then
                    Dim TmpConnectionPointIndex As String = TmpConnectionPoint.Index(tmp_CableIndicator.TopLevelParentGraphicalElement())
                    Dim ConnectionPointPositonList As VeltaNoConnectionPointsByPositions = tmp_CableIndicator.TopLevelParentGraphicalObject.ConnectionPointPositionList
                    ' The connection points sharing this point's position index are looked up in
                    ' the indicator's top-level position list and handed to the point's own
                    ' grouping.
                    Dim TmpConnectionPointList As VeltaNoDictionary = ConnectionPointPositonList.Item(TmpConnectionPointIndex)
                    ' Each call returns the growing list, which is reassigned so results build up
                    ' across all indicators.
                    ProcessedConnections = TmpConnectionPoint.GetGroupedConnections(TmpConnectionPointList, AssociatedEquipotentials, ProcessedConnectionPoints, ProcessedConnections, FlowThrough, ConnectedConnectionPorts, True, False)
                End If
            Next
        Next

        Return ProcessedConnections
    End Function
#End Region

#Region "Export all objects"
    '
    Public Overrides Function GetExportedObjects(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
        'list to add to or create if necessary
        AlreadyExportedObjects = MyBase.GetExportedObjects(GraphicalContext, AlreadyExportedObjects)

        'return if not printable
        If Not Printable Then Return AlreadyExportedObjects

        'initialize context
        Dim parentGraphicalElementContext As VeltaNoGraphicalElement = CType(GraphicalContext.List(0), VeltaNoGraphicalElement)

        'draw the line
        'port vector
        Dim tmpGraphicsPath As GraphicsPath = CType(GraphicsPath.Clone, GraphicsPath)
        ' Export uses the drawing transform with scale and zoom fixed at 1 and no area offset.
        Dim TmpContextAngle As Integer = GetContextAngle(GraphicalContext, False, False)
        Dim TmpContextPosition As Point = GetContextPosition(GraphicalContext, False, 0)

        Dim tmpGraphicsPath2 As GraphicsPath = GetScaledAndTranslatedPath(tmpGraphicsPath, 1.0!, 1.0!, TmpContextAngle, TmpContextPosition, Nothing)

        'Apply offset for margins computing
        tmpGraphicsPath2 = GetPathOffSetted(tmpGraphicsPath2, 1.0! * parentGraphicalElementContext.Scale(1.0!), Nothing)

        'transform the the path into point coordinates
        Dim tmp_Points As List(Of Point) = New List(Of Point)
        For Each TmpPointF As PointF In tmpGraphicsPath2.PathPoints
            ' Coordinates are converted with CInt, which rounds halves to even. For example, 12.5
            ' gives 12 and 13.5 gives 14.
            tmp_Points.Add(New Point(CInt(TmpPointF.X), CInt(TmpPointF.Y)))
        Next

        'don't forget to dispose of the temporary drawn path
        tmpGraphicsPath2.Dispose()

        'add exported line
        AlreadyExportedObjects.Add(New VeltaNoExportedPolyLineObject(tmp_Points, DrawingLineColor, LineWidth, LineStyle, True, False, Color.Transparent))

        'return
        Return AlreadyExportedObjects
    End Function
#End Region

#Region "UI"
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        'create menu template if necessary
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate

        'Get base template
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        'add the renumbering ribbon menu elements
        Dim tmp_Tab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")
        ' One large item per column in the renumbering tab.
        tmp_Tab.MaxLargeItemsPerColumn = 1
        'add the "Cable wire renumbering" section and its icon
        Dim tmp_Section As VeltaNoRibbonTabSection = tmp_Tab.GetOrCreateSection("Cable wire renumbering", "")
        ' Adds the renumber item with this block as the target and "RenumberCableWires" as its
        ' call; several callers are allowed at once.
        Dim tmp_RibbonItem As VeltaNoRibbonItem = tmp_Section.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, "RenumberCableWires", VeltaNoRibbonItem.Sizes.Large, "Renumber cable wires", Me, "RenumberCableWires", False, False, Nothing, False, "")

        'add the "cabling" ribbon menu elements
        tmp_Tab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        tmp_Section = tmp_Tab.GetOrCreateSection("Process functions", "")
        ' Adds the update item in Home; unlike renumbering, several callers at once are
        ' disallowed.
        tmp_RibbonItem = tmp_Section.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "ProcessCabling", VeltaNoRibbonItem.Sizes.Large, "Update cabling", Me, "UpdateCabling", True, False, Nothing, False, "")

        'return the template
        Return UIMenuAndRibbonTemplate
    End Function
    '
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        'define function status
        Select Case RibbonItem.GetElementaryFunctionCall
            ' Both ribbon calls are forwarded to the represented cable. With no cable the click
            ' does nothing.
            Case "RenumberCableWires", "UpdateCabling"
                If RepresentedCable IsNot Nothing Then RepresentedCable.ExecuteFunctionCall(RibbonItem, MultiItems)
            Case Else
                ' Every other call goes to the base implementation.
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems) : Exit Sub
        End Select
    End Sub
#End Region

#Region "Link"
    ''' <summary>
    ''' Holding Shift, or giving no cable (the user picks one), skips the free-wire check. When the check fails, a warning is shown and
    ''' Nothing is returned without linking.
    ''' </summary>
    Public Overrides Function LinkWithWorkObject(Optional ByVal WorkObjectToLinkTo As VeltaNoWorkObject = Nothing, Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal TopMostWorkObjectOnly As Boolean = False, Optional ByVal SkipWorkObjectDeletion As Boolean = False) As VeltaNoRelationalLink
        'check that the cable has enough free wires
        If WorkObjectToLinkTo IsNot Nothing AndAlso Not My.Computer.Keyboard.ShiftKeyDown AndAlso Not IsCableToLinkedToSufficient(WorkObjectToLinkTo) Then
            ' A failed check shows a warning and leaves the current link unchanged.
            Session.ShowMessage("The cable you selected does not have enough available wires.", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return Nothing
        End If

        ' Cabling is updated only after the base link, so the newly represented cable is the one
        ' updated.
        Dim TmpContextualLink As VeltaNoRelationalLink = MyBase.LinkWithWorkObject(WorkObjectToLinkTo, RaiseRefresh, TopMostWorkObjectOnly, SkipWorkObjectDeletion)

        If RepresentedCable IsNot Nothing Then RepresentedCable.UpdateCablingV2()

        Return TmpContextualLink
    End Function
    ''' <summary>
    ''' Anything that is not a cable fails the check, so linking to it needs Shift held.
    ''' </summary>
    Private Function IsCableToLinkedToSufficient(ByVal WorkObjectToLinkTo As VeltaNoWorkObject) As Boolean
        Dim tmp_Cable As VeltaNoCable = TryCast(WorkObjectToLinkTo, VeltaNoCable)
        If tmp_Cable Is Nothing Then
            Return False
        Else
            'return false if not enough connections under the work block are available in the associated cable
            If tmp_Cable.FilePath.Trim = "" Then
                ' A cable with a blank FilePath always passes.
                Return True
            Else
                ' Flagging connections here has the full side effects of
                ' FlagConnectionsUnderItself, even when the link is then refused.
                Dim ConnectionsUnder As VeltaNoDictionary = FlagConnectionsUnderItself()
                ' The cable needs at least one available wire per crossing connection. For
                ' example, 5 connections with 4 available wires fail, and 5 with 5 pass.
                If tmp_Cable.GetAvailableWires(ConnectionsUnder).Count < ConnectionsUnder.Count Then Return False Else Return True
            End If
        End If
    End Function
#End Region

#Region "Saving process"
    Public Overrides Function Save(Optional ByVal Overwrite As Boolean = True, Optional ByVal RaiseRefresh As Boolean = True, _
                                   Optional ByVal ShowMessageSavedOK As Boolean = True, _
                                   Optional ByVal ForSaveAs As Boolean = False, Optional ByVal SkipReplace As Boolean = False) As Boolean
        'flag the cable initial length
        TemporaryStoredPoint1Position = Point1.StoredPosition
        ' The far end is set to the default length while the base saves. The real position waits
        ' in the shared slot until RestoredSavedSubStructure.
        Point1.StoredPosition = New Point(0, cstDefaultPoint1Lenght)

        ' Whatever the base Save returns is passed on; Point1 is not restored here.
        Return MyBase.Save(Overwrite, RaiseRefresh, ShowMessageSavedOK, ForSaveAs, SkipReplace)
    End Function
    '
    Public Overrides Sub RestoredSavedSubStructure(ByVal StoredSubStructure As VeltaNoDictionary)
        ' Puts back the position remembered by the latest Save of any indicator.
        ' StoredSubStructure is not used.
        Point1.StoredPosition = TemporaryStoredPoint1Position
    End Sub
#End Region

#Region "Twisted groups"
    ''' <summary>
    ''' Groups crossing connections by parent cable for cables flagged as twisted groups. A
    ''' connection with wires in several such cables appears under each of them.
    ''' </summary>
    Private Function GetConnectionsInTwistedGroupCables() As Dictionary(Of VeltaNoCable, VeltaNoDictionary)
        Dim ConnectionsinTwistedGroups As Dictionary(Of VeltaNoCable, VeltaNoDictionary) = New Dictionary(Of VeltaNoCable, VeltaNoDictionary)
        For Each UniqueConnection As VeltaNoConnection In ConnectionsPassingUnder.List
            For Each tmp_Wire As VeltaNoWire In UniqueConnection.AssociatedWires(Nothing).List
                If tmp_Wire.ParentCable IsNot Nothing AndAlso tmp_Wire.ParentCable.TwistedGroup Then
                    If Not ConnectionsinTwistedGroups.ContainsKey(tmp_Wire.ParentCable) Then
                        ConnectionsinTwistedGroups.Add(tmp_Wire.ParentCable, New VeltaNoDictionary)
                    End If
                    ' Filled from ConnectionsPassingUnder, so the result is empty until
                    ' FlagConnectionsUnderItself has run.
                    ConnectionsinTwistedGroups.Item(tmp_Wire.ParentCable).Add(UniqueConnection, "")
                End If
            Next
        Next
        Return ConnectionsinTwistedGroups
    End Function
    '
    Private Function GetTwistedGroupsCrossLines() As List(Of List(Of Point))
        ' Half-width offset on one side of the line, rotated into the drawing frame. Its
        ' 180-degree turn gives the opposite side.
        Dim TmpCirclePosition1 As Point = New Point(0, CInt(Width / 2))
        TmpCirclePosition1 = VeltaNoGraphicalObject.GetRotatedPoint(TmpCirclePosition1, InducedAngle - 270)
        Dim TmpCirclePosition2 As Point = VeltaNoGraphicalObject.GetRotatedPoint(TmpCirclePosition1, 180)

        'Make position absolute
        Dim TmpZeroPoint As Point = DisplayedPosition(TopLevelParentGraphicalElement, False, True, 0)
        ' Subtracting the indicator's displayed position makes each crossing point relative to the
        ' indicator origin.
        Dim TmpOffset As Point = New Point(-TmpZeroPoint.X, -TmpZeroPoint.Y)

        Dim WireGroups As List(Of List(Of Point)) = New List(Of List(Of Point))

        'Create cross lines in the graphics path for connections 2 to 2. Do not display the connection going through itself (graphical position 0).
        For Each tmp_DictionaryOfConnectionsInCable As VeltaNoDictionary In GetConnectionsInTwistedGroupCables.Values
            ' A group needs at least two connections for any cross line to exist.
            If tmp_DictionaryOfConnectionsInCable.Count > 1 Then
                Dim TmpList As List(Of Point) = New List(Of Point)
                For Each UniqueConnection As VeltaNoConnection In tmp_DictionaryOfConnectionsInCable.List
                    Dim TmpIntersection As Point
                    If VeltaNoGraphicalElement.FindLinesIntersection(Point1.GetContextPosition(Point1.GetNaturalGraphicalContext(Nothing, Nothing), False, 0), _
                                                               GetContextPosition(GetNaturalGraphicalContext(Nothing, Nothing), False, 0), _
                                                               UniqueConnection.DisplayedPosition(TopLevelParentGraphicalObject, False, True, 0), _
                                                               UniqueConnection.Point1.Item(TopLevelParentGraphicalObject, False, True, 0), _
                                                               TmpIntersection) Then
                        ' Intersections at (0, 0) are skipped, so a group can end up with fewer
                        ' point pairs than connections.
                        If Not TmpIntersection.IsEmpty Then
                            TmpIntersection.Offset(TmpOffset)
                            Dim TmpCirclePosition1Intersection As Point = TmpIntersection
                            TmpCirclePosition1Intersection.Offset(TmpCirclePosition1)
                            Dim TmpCirclePosition2Intersection As Point = TmpIntersection
                            TmpCirclePosition2Intersection.Offset(TmpCirclePosition2)
                            ' The side offsets swap after each connection. Points go in as +A, -A
                            ' for the first, -A, +A for the second, and so on.
                            TmpList.Add(TmpCirclePosition1Intersection)
                            TmpList.Add(TmpCirclePosition2Intersection)
                            TmpCirclePosition1 = VeltaNoGraphicalObject.GetRotatedPoint(TmpCirclePosition1, 180)
                            TmpCirclePosition2 = VeltaNoGraphicalObject.GetRotatedPoint(TmpCirclePosition2, 180)
                        End If
                    End If
                Next
                ' The group is added even when fewer than three points were collected;
                ' GetGraphicsPath draws nothing for such a list.
                WireGroups.Add(TmpList)
            End If
        Next
        Return WireGroups
    End Function
#End Region

#Region "Paste process"
    '
    Public Overrides Sub JustGotPasted(ByVal PastedObjects As List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
        'manage instantiation
        If Instanciated Then Exit Sub

        'entirely done in just got inserted sub
    End Sub
    '
    Public Overrides Sub JustGotInserted()
    End Sub
    '
    '
    Public Sub JustGotInsertedAndResized()
        ' Clears the graphical caches, then flags crossing connections so ConnectionsPassingUnder
        ' reflects the new size and place.
        ResetGraphicalCashes()

        'Simulate connection list
        FlagConnectionsUnderItself()

        'Harness detection
        Dim tmp_HarnessCable As VeltaNoCable = Nothing
        Dim tmp_CableConnectionError As Boolean = False
        ' Looks for a single top-most cable across every wire of every crossing connection.
        For Each UniqueConnection As VeltaNoConnection In ConnectionsPassingUnder.List
            For Each tmp_Wire As VeltaNoWire In UniqueConnection.AssociatedWires(Nothing).List
                'set directly cable to grab the cable connections
                If tmp_HarnessCable Is Nothing AndAlso tmp_Wire.ParentCable IsNot Nothing Then
                    ' The first wire with a parent cable fixes the candidate top-most cable.
                    tmp_HarnessCable = tmp_Wire.ParentCable.TopMostCable
                ElseIf tmp_Wire.ParentCable IsNot Nothing AndAlso tmp_Wire.ParentCable.TopMostCable IsNot tmp_HarnessCable Then
                    'set connection as invalid
                    tmp_HarnessCable = Nothing : tmp_CableConnectionError = True
                    ' A wire whose top-most cable differs ends the search with no candidate and
                    ' the error flag set.
                    Exit For
                End If
            Next
            If tmp_CableConnectionError Then Exit For
        Next

        'set the work object to link the work object with
        If tmp_HarnessCable IsNot Nothing Then
            ' One common top-most cable, for example wires from two sub-cables of the same
            ' harness, becomes the linked work object.
            LinkWithWorkObject(tmp_HarnessCable)
        Else
            ' Without a common cable, the base paste handling runs as if instantiated. If that
            ' leaves no work object, linking to Nothing lets the user pick one.
            MyBase.JustGotPasted(Nothing, True, False)

            'else link with undefined work object
            If RepresentedWorkObject Is Nothing Then LinkWithWorkObject(Nothing)
        End If
    End Sub
#End Region

#Region "Single wire group calculator methods"
    '
    Public Function GetGroupedConnectionsForSingleWire(ByVal SingleWireCalculator As VeltaNoSingleWireGroupCalculator, _
                                                       ByVal StartingPort As VeltaNoConnectionPort, _
                                                       ByVal ConnectionSubGroup As VeltaNoConnectionSubGroup, _
                                                       Optional ByRef ProcessedConnectionPoints As VeltaNoDictionary = Nothing, Optional ByRef ProcessedConnections As VeltaNoDictionary = Nothing, Optional ByRef SingleWireConnectionGroup As VeltaNoDictionary = Nothing) As VeltaNoConnectionPort
        'create dictionary if necessary
        If SingleWireConnectionGroup Is Nothing Then SingleWireConnectionGroup = New VeltaNoDictionary
        ' The two dictionaries are created when not supplied, so the callee always gets instances
        ' to fill.
        If ProcessedConnections Is Nothing Then ProcessedConnections = New VeltaNoDictionary

        'return if not in associated work object
        If RepresentedCable Is Nothing Then Return Nothing

        ' Unlike GetGroupedConnections, this loop does not skip the indicator itself.
        For Each LinkedWorkBlock As VeltaNoWorkBlock In RepresentedCable.LinkedWorkBlocks.List
            'check that the indicator is a cable indicator
            Dim tmp_CableIndicator As VeltaNoCableIndicator = TryCast(LinkedWorkBlock, VeltaNoCableIndicator)
            If tmp_CableIndicator Is Nothing Then Continue For

            'check that the indicator is in a valid position
            If Not tmp_CableIndicator.IsValid(False, False) Then Continue For

            'process the routine for each of the points not yet processed (using new point - position dictionary)
            For Each TmpConnectionPoint As VeltaNoConnectionPoint In tmp_CableIndicator.ConnectionPoints.List
                ' Points already present in ProcessedConnectionPoints are skipped.
                If Not ProcessedConnectionPoints.ContainsKey(TmpConnectionPoint.ID) Then
                    Dim TmpConnectionPointIndex As String = TmpConnectionPoint.Index(TmpConnectionPoint.TopLevelParentGraphicalElement())
                    Dim ConnectionPointPositonList As VeltaNoConnectionPointsByPositions = TmpConnectionPoint.TopLevelParentGraphicalObject.ConnectionPointPositionList
                    ' The position lookup uses each point's own top-level parent.
                    Dim TmpConnectionPointList As VeltaNoDictionary = ConnectionPointPositonList.Item(TmpConnectionPointIndex)
                    ' The first non-Nothing port ends the whole search. A Nothing result means no
                    ' indicator point produced a port.
                    Dim TmpResultingPort As VeltaNoConnectionPort = TmpConnectionPoint.GetGroupedConnectionsForSingleWire(SingleWireCalculator, StartingPort, ConnectionSubGroup, _
                                                                                                                        ProcessedConnectionPoints, ProcessedConnections, SingleWireConnectionGroup, False)
                    'return processed port or Nothing if nothing more is to process
                    If TmpResultingPort IsNot Nothing Then Return TmpResultingPort
                End If
            Next
        Next

        'return (entire wire run process done)
        Return Nothing
    End Function
    '
    Public Function GetGroupedConnectionsForHarnessBranch(ByRef ProcessedConnectionPoints As HashSet(Of String), _
                                                          Optional ByVal NetBranchConnections As VeltaNoDictionary = Nothing, _
                                                          Optional ByRef ProcessedConnections As VeltaNoDictionary = Nothing, _
                                                          Optional ByVal OverrideNetBranchClass As Boolean = False) As VeltaNoDictionary
        'create dictionary if necessary
        If NetBranchConnections Is Nothing Then NetBranchConnections = New VeltaNoDictionary
        ' ProcessedConnections is created when not supplied, so the callee always gets an
        ' instance.
        If ProcessedConnections Is Nothing Then ProcessedConnections = New VeltaNoDictionary

        'return if not in associated work object
        If RepresentedCable Is Nothing Then Return Nothing

        ' Every valid indicator linked to the cable takes part, this one included.
        For Each LinkedWorkBlock As VeltaNoWorkBlock In RepresentedCable.LinkedWorkBlocks.List
            'check that the indicator is a cable indicator
            Dim tmp_CableIndicator As VeltaNoCableIndicator = TryCast(LinkedWorkBlock, VeltaNoCableIndicator)
            If tmp_CableIndicator Is Nothing Then Continue For

            'check that the indicator is in a valid position
            If Not tmp_CableIndicator.IsValid(False, False) Then Continue For

            'process the routine for each of the points not yet processed (using new point - position dictionary)
            For Each TmpConnectionPoint As VeltaNoConnectionPoint In tmp_CableIndicator.ConnectionPoints.List
                ' Points already in ProcessedConnectionPoints are skipped.
                If Not ProcessedConnectionPoints.Contains(TmpConnectionPoint.ID) Then
                    Dim TmpConnectionPointIndex As String = TmpConnectionPoint.Index(TmpConnectionPoint.TopLevelParentGraphicalElement())
                    Dim ConnectionPointPositonList As VeltaNoConnectionPointsByPositions = TmpConnectionPoint.TopLevelParentGraphicalObject.ConnectionPointPositionList
                    Dim TmpConnectionPointList As VeltaNoDictionary = ConnectionPointPositonList.Item(TmpConnectionPointIndex)

                    ' Each call returns the branch dictionary, which is reassigned so connections
                    ' build up across all indicators.
                    NetBranchConnections = TmpConnectionPoint.GetGroupedConnectionsForHarnessBranch(TmpConnectionPointList, NetBranchConnections, _
                                                                                                    ProcessedConnectionPoints, ProcessedConnections, OverrideNetBranchClass)
                End If
            Next
        Next

        'return the set of chained connections
        Return NetBranchConnections
    End Function
#End Region
End Class
