' Draws and edits a dimension that measures from its local origin to a construction point, Point1,
' with a child text object whose position, Point2, both shows the value and sets how far the
' dimension line is offset. Orthogonality picks whether the X offset, the Y offset or the straight
' distance is measured. The outline is built along the local X axis by SetDimensionHorizontalLine
' and SetArrows, shifted by LeftDimensionDistance, given extension lines, then rotated by
' DimensionAngle. Derived values live in fields with sentinel values that ResetCashedValues and
' ResetGraphicalCashes clear.
Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>
''' The code relies on this child layout: ConstructionPoints entry 1 is Point1, and the first child
''' graphical object that is a VeltaNoTextObject is the dimension text, whose Position is Point2.
''' The getters below return Nothing until those children exist.
''' </summary>
Public Class VeltaNoDimensionObject
    Inherits VeltaNoDrawingObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject, ByVal Position As Point,
                   ByVal Point1 As Point, ByVal Point2 As Point,
                   Optional ByVal Font As String = "Arial", Optional ByVal FontSize As Integer = 250,
                   Optional ByVal LineColor As Color = Nothing, Optional ByVal LineStyle As LineStyles = LineStyles.Plain,
                   Optional ByVal Width As Integer = -1, Optional ByVal IsSystem As Boolean = False,
                   Optional ByVal [ReadOnly] As Boolean = False,
                   Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, "Dimension", IsSystem, [ReadOnly], True)
        SetPosition(Position, False)
        ' Point1 is given in the dimension's local frame, so its coordinates are the offset from
        ' Position that MeasuredLength and the other getters read.
        Dim FirstConstructionPoint As New VeltaNoConstructionPoint(Me, "Construction Point", Point1.X, Point1.Y, False, False, False)
        ' Point2 is the dimension text's position, as the third click of the interactive path makes it.
        CreateDimensionText.SetPosition(Point2)
        ' An omitted LineColor is Nothing, which for Color is Color.Empty; IsEmpty then keeps the
        ' inherited line color.
        If Not LineColor.IsEmpty Then Me.DrawingLineColor = LineColor
        Me.LineStyle = LineStyle
        ' -1 marks an omitted width and keeps the inherited LineWidth.
        If Width <> -1 Then Me.LineWidth = Width
        ' With FromDerivedClass True, Parent is not told of the new child here; otherwise it is
        ' told only after position, text and style are set, so listeners see a complete dimension.
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    ''' <summary>
    ''' Interactive start with no points and no text. Creation mode makes Draw skip the object and
    ''' GetDrawingPath return only guide lines; the clicks arrive through AddConstructionPoint, and
    ''' ResetInCreation ends the mode.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject)
        MyBase.New(Parent, "Dimension", False, False, True)
        Me._InCreation = True
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Inbound draws the arrows inside the measured span and Outbound outside it;
    ''' SetDimensionHorizontalLine and SetArrows also fall back to the outside layout when the span
    ''' is too short.
    ''' </summary>
    Public Enum ArrowDisplayTypes
        Inbound
        Outbound
    End Enum

    ''' <summary>
    ''' Horizontal measures only Point1's X offset, Vertical only its Y offset, None the straight
    ''' distance; the choice also fixes DimensionAngle and how the extension lines are placed.
    ''' </summary>
    Public Enum OrthogonalityStatuses
        Horizontal
        Vertical
        None
    End Enum

    ''' <summary>
    ''' The cached definition doubles as the cache flag: while it is Nothing, the next read fetches
    ''' the class property and re-reads its value. The setter and UpdateCashedProperty both set it
    ''' to Nothing to force that.
    ''' </summary>
    Private _CashedArrowLengthPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedArrowLength As Integer
    Public Property ArrowLength As Integer
        Get
            If IsNothing(Me._CashedArrowLengthPropertyDefinition) Then
                Me._CashedArrowLengthPropertyDefinition = Me.Class("Arrow length", True)
                Me._CashedArrowLength = CInt(Me._CashedArrowLengthPropertyDefinition.GetValue(Me, True))
            End If
            Return Me._CashedArrowLength
        End Get
        Set(ByVal value As Integer)
            ' The comparison is against the last value read, so writing the value already held
            ' skips SetValue entirely.
            If value = Me._CashedArrowLength Then Exit Property
            ' The class property stores text, so the integer is written in string form and the
            ' next read converts it back with CInt.
            Me.Class("Arrow length", True).SetValue(Me, value.ToString, True, False)
            Me._CashedArrowLengthPropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Same caching scheme as ArrowLength. ArrowWidth is the full barb spread, halved by SetArrows,
    ''' and also the length by which the extension lines run past the dimension line.
    ''' </summary>
    Private _CashedArrowWidthPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedArrowWidth As Integer
    Public Property ArrowWidth As Integer
        Get
            If IsNothing(Me._CashedArrowWidthPropertyDefinition) Then
                Me._CashedArrowWidthPropertyDefinition = Me.Class("Arrow width", True)
                Me._CashedArrowWidth = CInt(Me._CashedArrowWidthPropertyDefinition.GetValue(Me, True))
            End If
            Return Me._CashedArrowWidth
        End Get
        Set(ByVal value As Integer)
            If value = Me._CashedArrowWidth Then Exit Property
            Me.Class("Arrow width", True).SetValue(Me, value.ToString, True, False)
            Me._CashedArrowWidthPropertyDefinition = Nothing
        End Set
    End Property

    Private _CashedArrowDisplayType As ArrowDisplayTypes = ArrowDisplayTypes.Inbound
    Private _CashedArrowDisplayTypePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Public Property ArrowDisplayType As ArrowDisplayTypes
        Get
            ' Only the outbound constant maps to Outbound; any other stored text, including an
            ' empty or unknown one, reads as Inbound.
            If IsNothing(Me._CashedArrowDisplayTypePropertyDefinition) Then
                Me._CashedArrowDisplayTypePropertyDefinition = Me.Class("Arrow display type", True)
                Dim DisplayType As String
                DisplayType = Me._CashedArrowDisplayTypePropertyDefinition.GetValue(Me, True)
                Select Case DisplayType
                    Case Is = cstOutboundArrowDisplayType
                        Me._CashedArrowDisplayType = ArrowDisplayTypes.Outbound
                    Case Else
                        Me._CashedArrowDisplayType = ArrowDisplayTypes.Inbound
                End Select
            End If
            Return Me._CashedArrowDisplayType
        End Get
        Set(ByVal value As ArrowDisplayTypes)
            If value = Me._CashedArrowDisplayType Then Exit Property
            ' Any value other than Inbound is written as the outbound constant.
            Select Case value
                Case Is = ArrowDisplayTypes.Inbound
                    Me.Class("Arrow display type", True).SetValue(Me, cstInboundArrowDisplayType, True, False)
                Case Else
                    Me.Class("Arrow display type", True).SetValue(Me, cstOutboundArrowDisplayType, True, False)
            End Select
            Me._CashedArrowDisplayTypePropertyDefinition = Nothing
        End Set
    End Property

    Private _CashedOrthogonality As OrthogonalityStatuses = OrthogonalityStatuses.None
    Private _CashedOrthogonalityPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Public Property Orthogonality As OrthogonalityStatuses
        Get
            ' The two constants map to Horizontal and Vertical; any other stored text reads as
            ' None, which is why the setter can write the plain string None.
            If IsNothing(Me._CashedOrthogonalityPropertyDefinition) Then
                Me._CashedOrthogonalityPropertyDefinition = Me.Class("Orthogonality", True)
                Dim OrthoType As String
                OrthoType = Me._CashedOrthogonalityPropertyDefinition.GetValue(Me, True)
                Select Case OrthoType
                    Case Is = cstHorizontalOrthogonality
                        Me._CashedOrthogonality = OrthogonalityStatuses.Horizontal
                    Case Is = cstVerticalOrthogonality
                        Me._CashedOrthogonality = OrthogonalityStatuses.Vertical
                    Case Else
                        Me._CashedOrthogonality = OrthogonalityStatuses.None
                End Select
            End If
            Return Me._CashedOrthogonality
        End Get
        Set(ByVal value As OrthogonalityStatuses)
            If value = Me._CashedOrthogonality Then Exit Property
            Select Case value
                Case Is = OrthogonalityStatuses.Horizontal
                    Me.Class("Orthogonality", True).SetValue(Me, cstHorizontalOrthogonality, True, False)
                Case Is = OrthogonalityStatuses.Vertical
                    Me.Class("Orthogonality", True).SetValue(Me, cstVerticalOrthogonality, True, False)
                Case Else
                    Me.Class("Orthogonality", True).SetValue(Me, "None", True, False)
            End Select
            Me._CashedOrthogonalityPropertyDefinition = Nothing
        End Set
    End Property

    Private _CashedPoint1 As VeltaNoConstructionPoint
    Public ReadOnly Property Point1 As VeltaNoConstructionPoint
        Get
            If IsNothing(Me._CashedPoint1) Then
                ' Point1 is the construction point at index 1, read only once the list holds more
                ' than one entry; until then the getter returns Nothing and tries again on each
                ' read.
                If Me.ConstructionPoints.Count > 1 Then
                    Me._CashedPoint1 = Me.ConstructionPoints.List(1)
                End If
            End If
            Return Me._CashedPoint1
        End Get
    End Property
    Private _CashedPoint2 As VeltaNoConstructionPoint
    Public ReadOnly Property Point2 As VeltaNoConstructionPoint
        Get
            ' Point2 is not one of the dimension's construction points but the dimension text's
            ' own position point, so it exists only once the text has been created.
            If IsNothing(Me._CashedPoint2) Then
                If Not IsNothing(Me.DimensionText) Then
                    Me._CashedPoint2 = Me.DimensionText.Position
                End If
            End If
            Return Me._CashedPoint2
        End Get
    End Property

    Private _CashedMeasuredLength As Integer = -1
    Private ReadOnly Property MeasuredLength As Integer
        Get
            ' -1 marks the cache empty. Horizontal keeps the signed X of Point1 and Vertical the
            ' signed Y; None takes the rounded straight distance, so Point1 at (300, 400) gives
            ' 500. A negative signed result fails the < 0 test and is recomputed on every read,
            ' giving the same value.
            If Me._CashedMeasuredLength < 0 Then
                Select Case Me.Orthogonality
                    Case Is = OrthogonalityStatuses.Horizontal
                        Me._CashedMeasuredLength = Me.Point1.StoredPosition.X
                    Case Is = OrthogonalityStatuses.Vertical
                        Me._CashedMeasuredLength = Me.Point1.StoredPosition.Y
                    Case Else
                        Me._CashedMeasuredLength = CInt(Math.Sqrt((Me.Point1.StoredPosition.X ^ 2) + (Me.Point1.StoredPosition.Y ^ 2)))
                End Select
            End If
            Return Me._CashedMeasuredLength
        End Get
    End Property

    Private _CashedTextMeasuredLength As String = Nothing
    Private ReadOnly Property TextMeasuredLength As String
        Get
            ' Nothing marks the cache empty. The sign is dropped for display, so a Horizontal
            ' dimension with Point1.X of -800 shows 800; the sign only steers which way arrows and
            ' stubs point.
            If IsNothing(Me._CashedTextMeasuredLength) Then
                Me._CashedTextMeasuredLength = Abs(Me.MeasuredLength).ToString
            End If
            Return Me._CashedTextMeasuredLength
        End Get
    End Property

    Private _CashedDimensionAngle As Single = 361
    Private ReadOnly Property DimensionAngle As Single
        Get
            ' 361 marks the cache empty, being above any angle set here. Horizontal is 0 and
            ' Vertical 90 degrees; for None the helper gives the angle at the origin between a ray
            ' along positive X and the ray to Point1.
            If Me._CashedDimensionAngle > 360 Then
                Select Case Me.Orthogonality
                    Case Is = OrthogonalityStatuses.Horizontal
                        Me._CashedDimensionAngle = 0
                    Case Is = OrthogonalityStatuses.Vertical
                        Me._CashedDimensionAngle = 90
                    Case Is = OrthogonalityStatuses.None
                        Dim H As New Point(X:=1000, Y:=0)
                        Me._CashedDimensionAngle = VeltaNoGraphicalObject.GetAngleBetweenLines(H, New Point(X:=0, Y:=0), Me.Point1.StoredPosition, False)
                End Select
            End If
            Return Me._CashedDimensionAngle
        End Get
    End Property

    Private _CashedDimensiontextAngle As Single = 361
    Private ReadOnly Property DimensiontextAngle As Single
        Get
            ' Same sentinel scheme as DimensionAngle; the only difference is Vertical, where the
            ' text gets 270 rather than the line's 90, turned half a turn from it.
            If Me._CashedDimensiontextAngle > 360 Then
                Select Case Me.Orthogonality
                    Case Is = OrthogonalityStatuses.Horizontal
                        Me._CashedDimensiontextAngle = 0
                    Case Is = OrthogonalityStatuses.Vertical
                        Me._CashedDimensiontextAngle = 270
                    Case Is = OrthogonalityStatuses.None
                        Dim H As New Point(X:=1000, Y:=0)
                        Me._CashedDimensiontextAngle = VeltaNoGraphicalObject.GetAngleBetweenLines(H, New Point(X:=0, Y:=0),
                                                                                                  Me.Point1.StoredPosition, False)
                End Select
            End If
            Return Me._CashedDimensiontextAngle
        End Get
    End Property

    Private _CashedDimensionArrowLine As GraphicsPath = Nothing
    Private ReadOnly Property DimensionArrowLine As GraphicsPath
        Get
            ' Each read builds a new path in the local frame: line and arrows along X from 0 to
            ' MeasuredLength, shifted by LeftDimensionDistance, then both extension lines, then a
            ' rotation by DimensionAngle. The field keeps the latest path so the reset methods can
            ' dispose it.
            Me._CashedDimensionArrowLine = New GraphicsPath
            Me._CashedDimensionArrowLine = Me.SetDimensionHorizontalLine(Me._CashedDimensionArrowLine)
            Me._CashedDimensionArrowLine = Me.SetArrows(Me._CashedDimensionArrowLine)
            Dim RefMatrix As New Matrix
            ' The shift is applied before the extension lines are added, so those lines still
            ' start at y = 0, the measured points, and end at the shifted dimension line.
            RefMatrix.Translate(0, CSng(Me.LeftDimensionDistance))
            Me._CashedDimensionArrowLine.Transform(RefMatrix)
            RefMatrix.Dispose()
            Dim Distance As Integer
            Distance = Me.ArrowWidth
            ' Both extension lines run ArrowWidth past the dimension line, on the side away from
            ' the measured points.
            Me._CashedDimensionArrowLine = Me.SetLeftVerticalLine(Me._CashedDimensionArrowLine, Distance)
            Me._CashedDimensionArrowLine = Me.SetRightVerticalLine(Me._CashedDimensionArrowLine, Distance)

            Dim RotMatrix As New Matrix
            ' A 90-degree rotation maps (x, y) to (-y, x); for Vertical that turns the line built
            ' at y = -Point2.X into one at x = Point2.X, running along Y from 0 to Point1.Y.
            RotMatrix.Rotate(Me.DimensionAngle)
            Me._CashedDimensionArrowLine.Transform(RotMatrix)
            RotMatrix.Dispose()
            Return Me._CashedDimensionArrowLine
        End Get
    End Property

    Private _LeftDimensionDistanceCashed As Boolean = False
    Private _CashedLeftDimensionDistance As Integer
    Private ReadOnly Property LeftDimensionDistance As Integer
        Get
            ' Signed offset of the dimension line from the measured axis, computed once per reset.
            ' Horizontal uses Point2.Y; Vertical uses -Point2.X so the 90-degree rotation lands
            ' the line at Point2.X; None starts from the distance between Point2 and the segment
            ' from the origin to Point1.
            If Not Me._LeftDimensionDistanceCashed Then
                Select Case Me.Orthogonality
                    Case Is = OrthogonalityStatuses.Horizontal
                        Me._CashedLeftDimensionDistance = Me.Point2.StoredPosition.Y
                    Case Is = OrthogonalityStatuses.Vertical
                        Me._CashedLeftDimensionDistance = 0 - Me.Point2.StoredPosition.X
                    Case Else
                        Me._CashedLeftDimensionDistance = CInt(VeltaNoGraphicalObject.DistanceToSegment(Me.Point2.StoredPosition, New Point(0, 0), Me.Point1.StoredPosition))
                        ' Rotating Point2 back by the dimension angle puts it in the unrotated
                        ' frame; a negative Y there means the text lies on the negative side, so
                        ' the distance is negated to shift the line that way.
                        Dim RotatedPoint As Point = VeltaNoGraphicalObject.GetRotatedPoint(Me.Point2.StoredPosition, -Me.DimensionAngle)
                        If RotatedPoint.Y < 0 Then
                            Me._CashedLeftDimensionDistance = -Me._CashedLeftDimensionDistance
                        End If
                End Select
                Me._LeftDimensionDistanceCashed = True
            End If
            Return Me._CashedLeftDimensionDistance
        End Get
    End Property

    Private _RightDimensionDistanceCashed As Boolean = False
    Private _CashedRightDimensionDistance As Integer
    Private ReadOnly Property RightDimensionDistance As Integer
        Get
            ' Signed run of the right extension line, measured from Point1 rather than the origin.
            ' Horizontal example: Point1 (1000, 200) and Point2 (500, 600) give 400, from y = 200
            ' up to the line at 600.
            If Not Me._RightDimensionDistanceCashed Then
                Select Case Me.Orthogonality
                    Case Is = OrthogonalityStatuses.Horizontal
                        Me._CashedRightDimensionDistance = Me.Point2.StoredPosition.Y - Me.Point1.StoredPosition.Y
                    Case Is = OrthogonalityStatuses.Vertical
                        Me._CashedRightDimensionDistance = Me.Point1.StoredPosition.X - Me.Point2.StoredPosition.X
                    Case Else
                        ' For None both extension lines start on the measured axis, so this equals
                        ' LeftDimensionDistance, sign included, found by the same back-rotation
                        ' test.
                        Me._CashedRightDimensionDistance = Abs(Me.LeftDimensionDistance)
                        Dim RotatedPoint As Point = VeltaNoGraphicalObject.GetRotatedPoint(Me.Point2.StoredPosition, -Me.DimensionAngle)
                        If RotatedPoint.Y < 0 Then
                            Me._CashedRightDimensionDistance = -Me._CashedRightDimensionDistance
                        End If
                End Select
                Me._RightDimensionDistanceCashed = True
            End If
            Return Me._CashedRightDimensionDistance
        End Get
    End Property

    Private _CashedDimensionText As VeltaNoTextObject
    Private ReadOnly Property DimensionText As VeltaNoTextObject
        Get
            ' Scans the graphical children and keeps the first text object found; if none exists
            ' the field stays Nothing and the scan repeats on the next read.
            If IsNothing(Me._CashedDimensionText) Then
                For Each ChildObject As VeltaNoBaseObject In Me.ChildrenGraphicalObjects.List
                    Me._CashedDimensionText = TryCast(ChildObject, VeltaNoTextObject)
                    If Not IsNothing(Me._CashedDimensionText) Then
                        Exit For
                    End If
                Next
            End If
            Return Me._CashedDimensionText
        End Get
    End Property

    Private _CashedBackGroundColor As Color
    Private ReadOnly Property BackGroundColor(ByVal BackColor As Color) As Color
        Get
            ' Only the BackColor passed on the first read after a reset is kept; later calls with
            ' another color get the stored one until ResetGraphicalCashes or ResetCashedValues
            ' empties it.
            If Me._CashedBackGroundColor.IsEmpty Then
                Me._CashedBackGroundColor = BackColor
            End If
            Return Me._CashedBackGroundColor
        End Get
    End Property

    Private _CashedBackGroundBrush As SolidBrush
    Private ReadOnly Property BackGroundBrush(ByVal BackColor As Color) As SolidBrush
        Get
            ' The brush is built from the cached color, so it follows the same first-call rule,
            ' and both reset methods dispose it.
            If IsNothing(Me._CashedBackGroundBrush) Then
                Me._CashedBackGroundBrush = New SolidBrush(Me.BackGroundColor(BackColor))
            End If
            Return Me._CashedBackGroundBrush
        End Get
    End Property
#End Region

#Region "Graphical cashes"

    ''' <summary>
    ''' Adds the dimension line along X. Multiplier is the sign of MeasuredLength, or 1 when it is
    ''' 0, so the outside stubs always extend away from the span at both ends, whichever way Point1
    ''' lies.
    ''' </summary>
    Private Function SetDimensionHorizontalLine(ByVal DimensionPath As GraphicsPath) As GraphicsPath
        Dim MeasuredAbsoluteLength, Multiplier As Integer
        MeasuredAbsoluteLength = Abs(Me.MeasuredLength)
        Multiplier = 1
        If MeasuredAbsoluteLength <> 0 Then
            ' Length over its absolute value gives 1 or -1: -800 / 800 is -1, which turns
            ' ShiftToRight negative, so with ArrowLength 100 the left stub runs to +150 and the
            ' right one to -950.
            Multiplier = CInt(Me.MeasuredLength / MeasuredAbsoluteLength)
        End If
        Dim ShiftToRight As Integer = Me.ArrowLength * Multiplier
        ' Arrows sit inside only when they are inbound and the length holds three arrow lengths, so
        ' an ArrowLength of 100 needs at least 300. Otherwise, a length of 250 becomes two stubs, 0
        ' to -150 and 250 to 400.
        If 3 * Me.ArrowLength <= MeasuredAbsoluteLength AndAlso Me.ArrowDisplayType = ArrowDisplayTypes.Inbound Then
            DimensionPath.StartFigure()
            DimensionPath.AddLine(New Point(0, 0), New Point(Me.MeasuredLength, 0))
        Else
            ' The stubs are 1.5 arrow lengths long, and CInt rounds half to even, so an
            ' ArrowLength of 25 gives 37.5, stored as 38.
            Dim ExtentToLeft As New Point(X:=0 - CInt(1.5 * ShiftToRight), Y:=0)
            Dim ExtentToRight As New Point(X:=Me.MeasuredLength + CInt(1.5 * ShiftToRight), Y:=0)
            DimensionPath.StartFigure()
            DimensionPath.AddLine(New Point(0, 0), ExtentToLeft)
            DimensionPath.StartFigure()
            DimensionPath.AddLine(New Point(Me.MeasuredLength, 0), ExtentToRight)
        End If
        Return DimensionPath
    End Function

    ''' <summary>
    ''' Adds four barbs, two at each measured end, each a segment leaving the end point. Inside, a
    ''' barb leaves towards the span; outside, away from it, so the tip sits on the end point either
    ''' way.
    ''' </summary>
    Private Function SetArrows(ByVal DimensionPath As GraphicsPath) As GraphicsPath
        Dim VerticalOffSet, MeasuredAbsoluteLength, Multiplier As Integer
        ' Half the width, rounded by CInt half to even: a width of 25 gives 12.5, stored as 12, so
        ' barbs sit at plus and minus 12.
        VerticalOffSet = CInt(Me.ArrowWidth / 2)
        MeasuredAbsoluteLength = Abs(Me.MeasuredLength)
        Multiplier = 1
        If MeasuredAbsoluteLength <> 0 Then
            Multiplier = CInt(Me.MeasuredLength / MeasuredAbsoluteLength)
        End If
        Dim ShiftToRight As Integer = Me.ArrowLength * Multiplier
        Dim Vertical1PointLeftUp, Vertical1PointLeftDown, Vertical2PointLeftUp, Vertical2PointLeftDown As Point
        ' This must use the same test as SetDimensionHorizontalLine, or the arrows and the
        ' line disagree. Inside, for length 1000, arrow length 100 and width 60, the barbs sit at
        ' (100, ±30) and (900, ±30). Outside (outbound, or too short), the barbs lie beyond each end.
        If 3 * Me.ArrowLength <= MeasuredAbsoluteLength AndAlso Me.ArrowDisplayType = ArrowDisplayTypes.Inbound Then
            Vertical1PointLeftUp = New Point(X:=ShiftToRight, Y:=VerticalOffSet)
            Vertical1PointLeftDown = New Point(X:=ShiftToRight, Y:=-VerticalOffSet)
            Vertical2PointLeftUp = New Point(X:=Me.MeasuredLength - ShiftToRight, Y:=VerticalOffSet)
            Vertical2PointLeftDown = New Point(X:=Me.MeasuredLength - ShiftToRight, Y:=-VerticalOffSet)
        Else
            Vertical1PointLeftUp = New Point(X:=-ShiftToRight, Y:=VerticalOffSet)
            Vertical1PointLeftDown = New Point(X:=-ShiftToRight, Y:=-VerticalOffSet)
            Vertical2PointLeftUp = New Point(X:=Me.MeasuredLength + ShiftToRight, Y:=VerticalOffSet)
            Vertical2PointLeftDown = New Point(X:=Me.MeasuredLength + ShiftToRight, Y:=-VerticalOffSet)
        End If
        ' Every segment starts its own figure, so no line joins one barb to the next, and each
        ' contributes exactly two path points, which the export loop in GetExportedObjects reads
        ' in pairs.
        DimensionPath.StartFigure()
        DimensionPath.AddLine(New Point(0, 0), Vertical1PointLeftUp)
        DimensionPath.StartFigure()
        DimensionPath.AddLine(New Point(0, 0), Vertical1PointLeftDown)
        DimensionPath.StartFigure()
        DimensionPath.AddLine(New Point(Me.MeasuredLength, 0), Vertical2PointLeftUp)
        DimensionPath.StartFigure()
        DimensionPath.AddLine(New Point(Me.MeasuredLength, 0), Vertical2PointLeftDown)
        Return DimensionPath
    End Function

    ''' <summary>
    ''' Draws the extension line at the origin from y = 0 to the offset line plus the protrusion.
    ''' The protrusion takes the offset's sign: offset -600 with ArrowWidth 60 ends the line at
    ''' -660.
    ''' </summary>
    Private Function SetLeftVerticalLine(ByVal DimensionPath As GraphicsPath, ByVal LineProtrusionDistance As Integer) As GraphicsPath
        If Me.LeftDimensionDistance < 0 Then
            LineProtrusionDistance = -LineProtrusionDistance
        End If
        Dim LeftVerticalEnd As New Point(X:=0, Y:=Me.LeftDimensionDistance + LineProtrusionDistance)
        DimensionPath.StartFigure()
        DimensionPath.AddLine(New Point(0, 0), LeftVerticalEnd)
        Return DimensionPath
    End Function

    ''' <summary>
    ''' Draws the extension line at the far measured point. Horizontal and Vertical work from Point1
    ''' and RightDimensionDistance; None works on the measured axis, where the far point is
    ''' (MeasuredLength, 0).
    ''' </summary>
    Private Function SetRightVerticalLine(ByVal DimensionPath As GraphicsPath, ByVal LineProtrusionDistance As Integer) As GraphicsPath
        If Me.RightDimensionDistance < 0 Then
            LineProtrusionDistance = -LineProtrusionDistance
        End If
        Dim ReferencePoint1, ReferencePoint2 As Point
        Select Case Me.Orthogonality
            Case Is = OrthogonalityStatuses.Horizontal
                ReferencePoint1 = Me.Point1.StoredPosition
                ' Horizontal example: Point1 (1000, 200), RightDimensionDistance 400 and
                ' ArrowWidth 60 give a line from (1000, 200) to (1000, 660).
                ReferencePoint2 = New Point(Me.Point1.StoredPosition.X, ReferencePoint1.Y + Me.RightDimensionDistance + LineProtrusionDistance)
            Case Is = OrthogonalityStatuses.Vertical
                ' Vertical works before the 90-degree rotation, so Point1 is pre-turned the other
                ' way to (Y, -X); the rotation brings it back onto Point1, and the line reaches
                ' Point2.X less or more the protrusion.
                ReferencePoint1 = New Point(Me.Point1.StoredPosition.Y, -Me.Point1.StoredPosition.X)
                ReferencePoint2 = New Point(ReferencePoint1.X, ReferencePoint1.Y + Me.RightDimensionDistance + LineProtrusionDistance)
            Case Else
                ' For None the left and right distances match, so this line has the same length as
                ' the left one, placed at the far end of the axis.
                ReferencePoint1 = New Point(X:=Me.MeasuredLength, Y:=0)
                ReferencePoint2 = New Point(X:=Me.MeasuredLength, Y:=Me.LeftDimensionDistance + LineProtrusionDistance)
        End Select
        DimensionPath.StartFigure()
        DimensionPath.AddLine(ReferencePoint1, ReferencePoint2)
        Return DimensionPath
    End Function
#End Region

#Region "Inherited graphical and behavior methods"

    ''' <summary>
    ''' Full reset: after the base succeeds it clears the property-definition caches, the cached
    ''' Point1, Point2 and text, and all geometry caches, disposing the path and brush first. When
    ''' the base returns False, this class's fields are left as they are.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then
            Return False
        Else
            Me._CashedArrowLengthPropertyDefinition = Nothing
            Me._CashedArrowWidthPropertyDefinition = Nothing
            Me._CashedArrowDisplayTypePropertyDefinition = Nothing
            Me._CashedPoint1 = Nothing
            Me._CashedPoint2 = Nothing
            Me._CashedOrthogonalityPropertyDefinition = Nothing
            Me._CashedMeasuredLength = -1
            Me._CashedDimensionAngle = 361
            Me._CashedDimensiontextAngle = 361
            If Not IsNothing(Me._CashedDimensionArrowLine) Then
                Me._CashedDimensionArrowLine.Dispose()
                Me._CashedDimensionArrowLine = Nothing
            End If
            Me._LeftDimensionDistanceCashed = False
            Me._RightDimensionDistanceCashed = False
            Me._CashedDimensionText = Nothing
            Me._CashedBackGroundColor = Nothing
            If Not IsNothing(Me._CashedBackGroundBrush) Then
                Me._CashedBackGroundBrush.Dispose()
                Me._CashedBackGroundBrush = Nothing
            End If
            Me._CashedTextMeasuredLength = Nothing
            Return True
        End If
    End Function

    ''' <summary>
    ''' Called with a property definition that has changed. Only the four cached definitions are
    ''' checked, by reference; a match drops that definition so its value is re-read, and clears
    ''' geometry, since arrow settings and orientation shape the path.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        ' Select Case True runs the first case whose test is True, so a Nothing argument matches
        ' the first cached definition that is still Nothing.
        Select Case True
            Case Is = (ReferencePropertyDefinition Is Me._CashedArrowLengthPropertyDefinition)
                Me._CashedArrowLengthPropertyDefinition = Nothing
                Me.ResetGraphicalCashes()
            Case Is = (ReferencePropertyDefinition Is Me._CashedArrowWidthPropertyDefinition)
                Me._CashedArrowWidthPropertyDefinition = Nothing
                Me.ResetGraphicalCashes()
            Case Is = (ReferencePropertyDefinition Is Me._CashedArrowDisplayTypePropertyDefinition)
                Me._CashedArrowDisplayTypePropertyDefinition = Nothing
                Me.ResetGraphicalCashes()
            Case Is = (ReferencePropertyDefinition Is Me._CashedOrthogonalityPropertyDefinition)
                Me._CashedOrthogonalityPropertyDefinition = Nothing
                Me.ResetGraphicalCashes()
        End Select
    End Sub

    ''' <summary>
    ''' Geometry-only reset: clears length and its text, angles, offsets, path and background, but
    ''' keeps the property definitions and the cached points and text object, which only
    ''' ResetCashedValues drops.
    ''' </summary>
    Public Overrides Function ResetGraphicalCashes(Optional ByVal SkipParentReset As Boolean = False,
                                                   Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) Then
            Return False
        Else
            Me._CashedMeasuredLength = -1
            Me._CashedDimensionAngle = 361
            Me._CashedDimensiontextAngle = 361
            If Not IsNothing(Me._CashedDimensionArrowLine) Then
                Me._CashedDimensionArrowLine.Dispose()
                Me._CashedDimensionArrowLine = Nothing
            End If
            Me._LeftDimensionDistanceCashed = False
            Me._RightDimensionDistanceCashed = False
            Me._CashedBackGroundColor = Nothing
            If Not IsNothing(Me._CashedBackGroundBrush) Then
                Me._CashedBackGroundBrush.Dispose()
                Me._CashedBackGroundBrush = Nothing
            End If
            Me._CashedTextMeasuredLength = Nothing
            Return True
        End If
    End Function

    ''' <summary>
    ''' When a child that is not a construction point is added, such as the dimension text, both
    ''' cached points are dropped so Point2 can be found through the new text on the next read.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        If IsNothing(TryCast(AddedObject, VeltaNoConstructionPoint)) Then
            Me._CashedPoint1 = Nothing
            Me._CashedPoint2 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Removal follows the same rule: losing a child that is not a construction point, such as the
    ''' text, drops both cached points.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        If IsNothing(TryCast(RemovedObject, VeltaNoConstructionPoint)) Then
            Me._CashedPoint1 = Nothing
            Me._CashedPoint2 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Nothing for a Rectangle is the default empty rectangle at (0, 0).
    ''' </summary>
    Protected Overrides Function GetDisplayedArea() As Rectangle
        Return Nothing
    End Function

    ''' <summary>
    ''' Without construction points there is nothing to draw. While in creation the path holds only
    ''' guide lines for the mouse; afterwards it is the full DimensionArrowLine.
    ''' </summary>
    Protected Overrides Function GetDrawingPath(Optional ByVal ZoomRatio As Single = 1) As GraphicsPath
        If Me.ConstructionPoints.Count = 0 Then
            Return Nothing
        Else
            If Me.InCreation Then
                Dim P As New GraphicsPath
                Select Case True
                    ' Third stage: once the text exists, the guide runs from the origin to the
                    ' text position moved by the mouse offset, and on to Point1.
                    Case Is = Not IsNothing(Me.DimensionText)
                        Dim Point2Reference As Point = Me.Point2.StoredPosition
                        Point2Reference.Offset(Me.Point2.GetMouseOffSetPoint(ZoomRatio))
                        P.AddLine(New Point(0, 0), Point2Reference)
                        P.AddLine(Point2Reference, Me.Point1.StoredPosition)
                    ' Second stage: with two construction points and no text yet, a single guide
                    ' runs from the origin to Point1's mouse offset.
                    Case Is = (Me.ConstructionPoints.Count = 2)
                        Dim Point1Reference As Point = New Point(0, 0)
                        Point1Reference.Offset(Me.Point1.GetMouseOffSetPoint(ZoomRatio))
                        P.AddLine(New Point(0, 0), Point1Reference)
                End Select
                Return P
            Else
                Return Me.DimensionArrowLine
            End If
        End If
    End Function

    ''' <summary>
    ''' Counts how many construction points and the text position fall inside the selection area,
    ''' taking positions in the context of the first element of GraphicalContext.
    ''' </summary>
    Public Overrides Function SelectionAreaHitTest(ByVal GraphicalContext As VeltaNoDictionary, ByVal SelectionArea As Rectangle,
                                                   ByVal ShowEmptyAttributeNames As Boolean,
                                                   Optional ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList = Nothing) As SelectionAreaResults
        Try
            Dim TopElement As VeltaNoGraphicalElement = GraphicalContext.List(0)
            If IsNothing(AlreadySelectedGraphicalContexts) Then
                AlreadySelectedGraphicalContexts = New VeltaNoDictionaryList
            End If
            Dim PointsInsideSelection As Integer
            For Each ConstructionPoint As VeltaNoConstructionPoint In Me.ConstructionPoints.List
                If Me.IsPointWithinSelectionArea(ConstructionPoint.GetContextPosition(TopElement, False, True, 0),
                                                 SelectionArea) Then
                    PointsInsideSelection += 1
                    ' A negative width selects on first contact: one point inside is enough for a
                    ' Partial result, and the context is recorded.
                    If SelectionArea.Width < 0 Then
                        AlreadySelectedGraphicalContexts.Add(GraphicalContext)
                        Return SelectionAreaResults.Partial
                    End If
                End If
            Next
            ' If DimensionText is Nothing this call throws, and the Catch below turns that into
            ' None.
            If Me.IsPointWithinSelectionArea(Me.DimensionText.GetContextPosition(TopElement, False, True, 0),
                                             SelectionArea) Then
                PointsInsideSelection += 1
                If SelectionArea.Width < 0 Then
                    AlreadySelectedGraphicalContexts.Add(GraphicalContext)
                    Return SelectionAreaResults.Partial
                End If
            End If
            ' Complete needs exactly three points inside, which with two construction points means
            ' both and the text; with a positive width, fewer gives None, never Partial.
            If PointsInsideSelection = 3 Then
                AlreadySelectedGraphicalContexts.Add(GraphicalContext)
                Return SelectionAreaResults.Complete
            Else
                Return SelectionAreaResults.None
            End If
        Catch ex As Exception
            Return SelectionAreaResults.None
        End Try
    End Function

    ''' <summary>
    ''' The first two clicks become construction points through the base; any later click creates
    ''' the dimension text and returns its position point.
    ''' </summary>
    Public Overrides Function AddConstructionPoint(ByVal CurrentPoint As Point) As VeltaNoConstructionPoint
        If Me.ConstructionPoints.Count < 2 Then
            Return MyBase.AddConstructionPoint(CurrentPoint)
        Else
            Return Me.CreateDimensionText.Position
        End If
    End Function

    ''' <summary>
    ''' Prefers a class text template named Dimension text; without one it builds a default grey,
    ''' centred text at the origin. Either way the text's Angle property gets a reference
    ''' expression, so it follows the dimension's text angle.
    ''' </summary>
    Private Function CreateDimensionText() As VeltaNoTextObject
        Dim NewDimensionText As VeltaNoTextObject = Nothing
        Dim AngleProperty As VeltaNoInterfaces.IVeltaNoValueHolder
        For Each ChildObject As VeltaNoWorkObject In Me.Class.ChildrenWorkObjects.List
            Dim TextTemplate As VeltaNoTextTemplate = TryCast(ChildObject, VeltaNoTextTemplate)
            If Not IsNothing(TextTemplate) Then
                If TextTemplate.Name(True) = "Dimension text" Then
                    NewDimensionText = TextTemplate.GetTextObject(Me)
                    NewDimensionText.IsSystem = True
                    Exit For
                End If
            End If
        Next
        If IsNothing(NewDimensionText) Then
            'No dimension text template has been found in the class
            NewDimensionText = New VeltaNoTextObject(Me)
            NewDimensionText.IsSystem = True
            ' A new text has no construction point yet: its position is created here.
            NewDimensionText.SetPosition(New Point(X:=0, Y:=0))
            NewDimensionText.Color = Color.FromArgb(255, 78, 78, 78)
            NewDimensionText.FontSize = 200
            NewDimensionText.Alignment = VeltaNoTextObject.TextAlignments.Center
            ' The value is a reference expression naming the parent's measured length, answered by
            ' the GETMEASUREDLENGTH case of EvaluateQuery.
            NewDimensionText.Value(True) = "<r:Parent.GetMeasuredLength>"
        End If
        AngleProperty = NewDimensionText.Class("Angle", True)
        AngleProperty.SetValue(NewDimensionText, "<r:Parent.GetDimensionTextAngle>", True, False)
        Return NewDimensionText
    End Function

    ''' <summary>
    ''' Answers the queries named in the text's reference expressions; anything else goes to the
    ''' base.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Select Case BaseQuery
            Case Is = "GETMEASUREDLENGTH"
                QueryResult.Value(True) = Me.GetMeasuredLength

            Case Is = "GETDIMENSIONANGLE"
                ' Angles are sent as whole degrees; CInt rounds to nearest, half to even, so 45.5
                ' becomes 46 and 44.5 becomes 44.
                QueryResult.Value(True) = CInt(Me.DimensionAngle).ToString

            Case Is = "GETDIMENSIONTEXTANGLE"
                QueryResult.Value(True) = CInt(Me.DimensiontextAngle).ToString

            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    ''' <summary>
    ''' The absolute length text is formatted as a measurement in the session's display unit.
    ''' </summary>
    Private Function GetMeasuredLength() As String
        Return VeltaNoSetting.GetDisplayedValue(Me.TextMeasuredLength,
                                               VeltaNoSetting.Types.Measurement,
                                               Nothing,
                                               Me.Session.DisplayDimensionUnit)
    End Function

    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean,
                              ByVal BackColor As Color, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False,
                              Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional SourceScale As Single = 1, Optional SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        ' Nothing is drawn while the dimension is being created. Otherwise the base draws the
        ' path, a filled rectangle then hides the line under the text, and the text is drawn last
        ' so it sits on that patch.
        If Me.InCreation Then
            Exit Sub
        End If
        ' During print drawing, non-printable dimensions are left out.
        If Not Me.Printable AndAlso VeltaNoGlobalStuff.DrawForPrint Then
            Exit Sub
        End If
        MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor,
                    DrawingAreaOffSet,
                    ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
        Dim TopElement As VeltaNoGraphicalElement
        TopElement = Context.List(0)
        If Not IsNothing(Me.DimensionText) Then
            Dim TextContext As New VeltaNoDictionary(Context)
            TextContext.Add(Me.DimensionText, "")
            Dim TextPath As New GraphicsPath
            Dim TextBorders As Rectangle = Me.DimensionText.DisplayedArea
            ' The text's area is widened by 50 on each side before filling, so the dimension line
            ' stops short of the characters.
            TextBorders.X -= 50
            TextBorders.Width += 100
            TextPath.AddRectangle(TextBorders)
            Dim TextAngle As Integer
            TextAngle = Me.DimensionText.GetContextAngle(TextContext, False, False)
            Dim TextPosition As Point
            TextPosition = Me.DimensionText.GetContextPosition(TextContext, False, 0)
            Dim ScaleFactor As Single
            ' GetScaleFactors fills ScaleFactor through its argument; ConsiderScale is passed on
            ' to it.
            Me.GetScaleFactors(Context, ZoomRatio, ScaleFactor, ConsiderScale)
            Dim DX, DY As Integer
            ' The offset is divided by ZoomRatio before the path helper scales again: an offset of
            ' 200 at zoom 2 becomes 100.
            DX = CInt(DrawingAreaOffSet.X / ZoomRatio)
            DY = CInt(DrawingAreaOffSet.Y / ZoomRatio)
            Dim TotalOffset As Point = New Point(X:=DX, Y:=DY)
            Dim FinalTextPath As GraphicsPath = Me.GetScaledAndTranslatedPath(TextPath, ScaleFactor, ZoomRatio, TextAngle, TextPosition, TotalOffset)
            FinalTextPath = Me.GetPathOffSetted(FinalTextPath, ZoomRatio * TopElement.Scale(1), MarginOffSet)
            ' The fill uses the background brush, whose color comes from the first BackColor seen
            ' since the last reset.
            GraphicalDisplayGraphics.FillPath(Me.BackGroundBrush(BackColor), FinalTextPath)
            FinalTextPath.Dispose()
            Me.DimensionText.Draw(TextContext, GraphicalDisplayGraphics, ZoomRatio,
                                  ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, False, 1, Nothing, MarginOffSet)
        End If
    End Sub

    Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, ByVal AbsoluteMousePosition As Point,
                                      ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single,
                                      ByVal SelectedObjects As VeltaNoSelectedUIItemList, Optional ByVal ConsiderScale As Boolean = True,
                                      Optional ByVal SurfaceTest As Boolean = False, Optional ByVal SourceScale As Single = 1,
                                      Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing) As VeltaNoGraphicalElement
        ' The text is tested first, so a click on it returns the text rather than the dimension.
        If Not IsNothing(Me.DimensionText) Then
            Dim TextContext As New VeltaNoDictionary(Context)
            TextContext.Add(Me.DimensionText, "")
            If Not IsNothing(Me.DimensionText.HitTest(TextContext, AbsoluteMousePosition,
                                                      GraphicalDisplayGraphics, ZoomRatio,
                                                      SelectedObjects, ConsiderScale,
                                                      SurfaceTest, 1, ShowEmptyAttributeNames, Nothing, MarginOffSet)) Then
                ' Context is ByRef: on a text hit the caller receives the context extended with
                ' the text.
                Context = TextContext
                Return Me.DimensionText
            End If
        End If
        Return MyBase.HitTest(Context, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio,
                              SelectedObjects, ConsiderScale, SurfaceTest, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)
    End Function

    ''' <summary>
    ''' Once interactive creation ends, the orientation is chosen from where the text was placed.
    ''' </summary>
    Public Overrides Sub ResetInCreation(Optional ByVal UI As VeltaNoInterfaces.IVeltaNoUI = Nothing)
        MyBase.ResetInCreation(UI)
        Me.SetOrthogonalityAfterCreation()
    End Sub

    ''' <summary>
    ''' True when Point2.Y lies between 0 and Point1.Y on the same side: with Point1.Y 200, text Y
    ''' 100 gives True and 600 gives False; with Point1.Y -200, text Y -100 gives True. Any
    ''' exception, such as a missing point, gives False.
    ''' </summary>
    Private Function TextIsVerticallyBetweenMeasuredPoints() As Boolean
        Try
            Select Case True
                Case Is = (Me.Point2.StoredPosition.Y >= 0)
                    If Me.Point2.StoredPosition.Y <= Me.Point1.StoredPosition.Y Then
                        Return True
                    Else
                        Return False
                    End If
                Case Else
                    If Me.Point2.StoredPosition.Y >= Me.Point1.StoredPosition.Y Then
                        Return True
                    Else
                        Return False
                    End If
            End Select
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same test on X: with Point1.X 1000, text X 500 counts as between and 1200 does not.
    ''' </summary>
    Private Function TextIsHorizontallyBetweenMeasuredPoints() As Boolean
        Try
            Select Case True
                Case Is = (Me.Point2.StoredPosition.X >= 0)
                    If Me.Point2.StoredPosition.X <= Me.Point1.StoredPosition.X Then
                        Return True
                    Else
                        Return False
                    End If
                Case Else
                    If Me.Point2.StoredPosition.X >= Me.Point1.StoredPosition.X Then
                        Return True
                    Else
                        Return False
                    End If
            End Select
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Text between the ends in X but outside them in Y gives Horizontal, for example Point1 (1000,
    ''' 200) with text at (500, 600). Text outside in X but between in Y gives Vertical, for example
    ''' text at (1200, 100). Inside both, or outside both, leaves the orientation unchanged.
    ''' </summary>
    Private Sub SetOrthogonalityAfterCreation()
        Select Case True
            Case Is = Me.TextIsHorizontallyBetweenMeasuredPoints
                If Not Me.TextIsVerticallyBetweenMeasuredPoints Then
                    Me.Orthogonality = OrthogonalityStatuses.Horizontal
                End If
            Case Is = Me.TextIsVerticallyBetweenMeasuredPoints
                Me.Orthogonality = OrthogonalityStatuses.Vertical
        End Select
    End Sub

    ''' <summary>
    ''' Adds two large toggle items under Home, Dimension settings, whose function calls are the
    ''' orthogonality constants that ExecuteFunctionCall matches; their statuses are set from the
    ''' current orthogonality.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        Dim MainTab As VeltaNoRibbonTab
        MainTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        Dim HorizontalSection As VeltaNoRibbonTabSection
        HorizontalSection = MainTab.GetOrCreateSection("Dimension settings", "")
        Dim HorizontalDimensionItem, VerticalDimensionItem As VeltaNoRibbonItem
        HorizontalDimensionItem = HorizontalSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True,
                                                                          "HorizontalDimension", VeltaNoRibbonItem.Sizes.Large, "Force horizontal dimension",
                                                                          Me, cstHorizontalOrthogonality,
                                                                          True, True, Nothing, False, "")
        VerticalDimensionItem = HorizontalSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True,
                                                                        "VerticalDimension", VeltaNoRibbonItem.Sizes.Large, "Force vertical dimension",
                                                                        Me, cstVerticalOrthogonality,
                                                                        True, True, Nothing, False, "")
        Me.SetOrthogonalityRibbonItemsStatuses(HorizontalDimensionItem, VerticalDimensionItem)
        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' At most one item is Active; None leaves both Inactive.
    ''' </summary>
    Private Sub SetOrthogonalityRibbonItemsStatuses(ByVal HorizontalDimensionItem As VeltaNoRibbonItem, ByVal VerticalDimensionItem As VeltaNoRibbonItem)
        Select Case Me.Orthogonality
            Case Is = OrthogonalityStatuses.Horizontal
                HorizontalDimensionItem.Status = VeltaNoRibbonItem.Statuses.Active
                VerticalDimensionItem.Status = VeltaNoRibbonItem.Statuses.Inactive
            Case Is = OrthogonalityStatuses.Vertical
                HorizontalDimensionItem.Status = VeltaNoRibbonItem.Statuses.Inactive
                VerticalDimensionItem.Status = VeltaNoRibbonItem.Statuses.Active
            Case Else
                HorizontalDimensionItem.Status = VeltaNoRibbonItem.Statuses.Inactive
                VerticalDimensionItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        End Select
    End Sub

    ''' <summary>
    ''' Both orthogonality items go to SetOrthogonality; any other call is handled by the base.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case Is = cstHorizontalOrthogonality
                Me.SetOrthogonality(RibbonItem)
            Case Is = cstVerticalOrthogonality
                Me.SetOrthogonality(RibbonItem)
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select
    End Sub

    ''' <summary>
    ''' Reads the item's status at call time: Active sets that orientation, any other status sets
    ''' None.
    ''' </summary>
    Private Sub SetOrthogonality(ByVal RibbonItem As VeltaNoRibbonItem)
        Select Case RibbonItem.FunctionCall
            Case Is = cstHorizontalOrthogonality
                If RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active Then
                    Me.Orthogonality = OrthogonalityStatuses.Horizontal
                Else
                    Me.Orthogonality = OrthogonalityStatuses.None
                End If
            Case Is = cstVerticalOrthogonality
                If RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active Then
                    Me.Orthogonality = OrthogonalityStatuses.Vertical
                Else
                    Me.Orthogonality = OrthogonalityStatuses.None
                End If
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' Asks for a new length, pre-filled with the text's current value, and moves Point1 so the
    ''' measurement matches. Empty or Nothing input does nothing; a bad format only shows a message.
    ''' The change runs between InitialiseUserFunctionCall and CloseUserFunctionCall.
    ''' </summary>
    Public Sub ForceDimensionValue()
        Dim NewValue As String = Nothing, ScaleRatio As Double
        NewValue = Me.Session.GetUserInput_OLD("Please enter desired dimension value:", Me.DimensionText.Value(True),
                                               MessageBoxButtons.OKCancel, MessageBoxIcon.None)
        If String.IsNullOrEmpty(NewValue) Then Exit Sub
        If Not VeltaNoSetting.VerifyValueFormat(NewValue, VeltaNoSetting.Types.Measurement) Then
            Me.Session.ShowMessage("Incorrect value format!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            Me.Session.InitialiseUserFunctionCall("Force dimension value", False)
            Select Case Me.Orthogonality
                Case OrthogonalityStatuses.Horizontal
                    ' Only the X of Point1 changes and its sign is kept: Point1.X -800 with an
                    ' input of 500 gives -500.
                    ScaleRatio = Me.Point1.StoredPosition.X / Abs(Me.Point1.StoredPosition.X)
                    Me.Point1.StoredPosition = New Point(X:=CInt(CInt(NewValue) * ScaleRatio), Y:=Me.Point1.StoredPosition.Y)
                    ' Full reset so every cached length, angle and offset is recomputed from the
                    ' moved Point1.
                    Me.ResetCashedValues(True)

                Case OrthogonalityStatuses.Vertical
                    ScaleRatio = Me.Point1.StoredPosition.Y / Abs(Me.Point1.StoredPosition.Y)
                    Me.Point1.StoredPosition = New Point(X:=Me.Point1.StoredPosition.X, Y:=CInt(CInt(NewValue) * ScaleRatio))
                    Me.ResetCashedValues(True)

                Case Else
                    ' For None the new length is laid along X and rotated by the dimension angle,
                    ' keeping Point1's direction from the origin.
                    Dim MeasuredLinePoint As New Point(X:=CInt(NewValue), Y:=0)
                    Dim RotatedPoint As Point
                    RotatedPoint = VeltaNoGraphicalElement.RotatePoint(MeasuredLinePoint, Me.DimensionAngle)
                    Me.Point1.StoredPosition = RotatedPoint
                    Me.ResetCashedValues(True)
            End Select
            Me.Session.CloseUserFunctionCall("Force dimension value", True)
        End If
    End Sub

    Public Overrides Function GetExportedObjects(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As System.Collections.Generic.List(Of VeltaNoExportedObject)
        ' Non-printable dimensions return the list unchanged. Otherwise each segment of the
        ' drawing path becomes a two-point polyline, followed by the text's background where
        ' needed, and the text.
        If Not Me.Printable Then
            Return AlreadyExportedObjects
        Else
            Dim CopiedPath As GraphicsPath
            ' The path is cloned so transforming it into context space leaves the drawing path
            ' itself unchanged.
            CopiedPath = Me.DrawingPath.Clone
            Dim Angle As Integer
            Angle = Me.GetContextAngle(GraphicalContext, False, False)
            Dim Position As Point
            Position = Me.GetContextPosition(GraphicalContext, False, 0)
            Dim ScaleFactor As Single
            Me.GetScaleFactors(GraphicalContext, 1, ScaleFactor, True)
            Dim FinalTextPath As GraphicsPath
            FinalTextPath = Me.GetScaledAndTranslatedPath(CopiedPath, ScaleFactor, 1, Angle, Position, Nothing)
            ' Points are read in pairs, relying on each figure of the finished path being one
            ' two-point segment; coordinates are rounded to integers.
            For PointCounter As Integer = 0 To FinalTextPath.PathPoints.Count - 1 Step 2
                Dim PathPoint1, PathPoint2 As PointF
                PathPoint1 = FinalTextPath.PathPoints(PointCounter)
                PathPoint2 = FinalTextPath.PathPoints(PointCounter + 1)
                Dim IPoint1, IPoint2 As Point
                IPoint1 = New Point(CInt(PathPoint1.X), CInt(PathPoint1.Y))
                IPoint2 = New Point(CInt(PathPoint2.X), CInt(PathPoint2.Y))
                Dim PointList As New List(Of Point)
                PointList.Add(IPoint1)
                PointList.Add(IPoint2)
                AlreadyExportedObjects.Add(New VeltaNoExportedPolyLineObject(PointList, Me.LinePen(1, Nothing).Color,
                                                                            CSng(Me.LineWidth), Me.LineStyle,
                                                                            False, False, Color.Transparent))
            Next
            Dim TextContext As New VeltaNoDictionary(GraphicalContext)
            TextContext.Add(Me.DimensionText, "")
            ' Draw always fills a patch behind the text; when the text's own background is not
            ' opaque, that patch is exported here to match.
            If Not Me.DimensionText.OpaqueBackground Then
                AlreadyExportedObjects = Me.DimensionText.GetExportedOpaqueBackGround(TextContext, AlreadyExportedObjects, True)
            End If
            AlreadyExportedObjects = Me.DimensionText.GetExportedObjects(TextContext, AlreadyExportedObjects)
            Return AlreadyExportedObjects
        End If
    End Function

#Region "SnapAxis"
    ''' <summary>
    ''' After creation, offers X and Y snap axes through the dimension's origin and through Point1,
    ''' both in context coordinates.
    ''' </summary>
    Public Overrides Function SetSnapAxis(ByVal GraphicalContext As VeltaNoDictionary) As List(Of VeltaNoSnapAxis)
        Dim ReturnedResults As New List(Of VeltaNoSnapAxis)
        If Me.InCreation Then
            Return ReturnedResults
        Else
            Dim Center As Point
            Center = Me.GetContextPosition(GraphicalContext, False, 0)
            ReturnedResults.Add(New VeltaNoSnapAxis(Me, Center,
                                                   Center, VeltaNoSnapAxis.AxisOrientations.X))
            ReturnedResults.Add(New VeltaNoSnapAxis(Me, Center,
                                                   Center, VeltaNoSnapAxis.AxisOrientations.Y))
            Dim PointContext As New VeltaNoDictionary(GraphicalContext)
            ' Point1's position is taken in a context extended with Point1 itself.
            PointContext.Add(Me.Point1, "")
            Dim Point1Position As Point = Me.Point1.GetContextPosition(PointContext, False, 0)
            ReturnedResults.Add(New VeltaNoSnapAxis(Me, Point1Position,
                                                   Point1Position, VeltaNoSnapAxis.AxisOrientations.X))
            ReturnedResults.Add(New VeltaNoSnapAxis(Me, Point1Position,
                                                   Point1Position, VeltaNoSnapAxis.AxisOrientations.Y))
            Return ReturnedResults
        End If
    End Function

    Public Overrides Sub CollectSnapAxis(ByRef SnapAxisCollector As VeltaNoSnapAxisCollector, ByVal GraphicalContext As VeltaNoDictionary)
        ' Passes each owned snap axis for this context to the collector.
        For Each AxisItem As VeltaNoSnapAxis In Me.OwnedSnapAxis(GraphicalContext)
            SnapAxisCollector.AddAxisCoordinates(AxisItem)
        Next
    End Sub
#End Region

    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        ' After the base handling, a change to the Orthogonality property rebuilds the ribbon so
        ' the toggle statuses follow it.
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
        Dim Prop As VeltaNoProperty = TryCast(ValueHolder, VeltaNoProperty)
        If Not IsNothing(Prop) Then
            Select Case Prop.Name
                Case "Orthogonality"
                    ' Skipped while the environment is loading or when no UI is active.
                    If Not IsNothing(Me.Session.ActiveUI) AndAlso Not VeltaNoEnvironment.EnvironmentLoading Then
                        Me.Session.ActiveUI.SetRibbon()
                    End If
            End Select
        End If
    End Sub
End Class
