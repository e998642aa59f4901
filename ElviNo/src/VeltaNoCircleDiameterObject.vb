''' <summary>
''' Models a circle defined by two points at opposite ends of its diameter: the object's own
''' position and one child construction point. GetDrawingPath builds the circle from those two
''' points, and GetDisplayedArea takes its integer bounds. ScaledRadius and ScaledCenterPoint are
''' derived from that bounding box, and SelectionAreaHitTest and GetExportedObjects both rely on it.
''' The second point is looked up once and kept in _CashedPoint1. The cache-reset override and the
''' child add and remove overrides clear that field, so the next Point1 read looks the point up
''' again.
''' </summary>
Public Class VeltaNoCircleDiameterObject
    Inherits VeltaNoClosedDrawingObject

#Region "Constructors"
    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Builds a finished circle. Position becomes the object's own position and Point1 becomes its
    ''' construction point. An empty SegmentColor, which is the default Nothing, keeps the inherited
    ''' line color. The parent's child-added event is raised here only when FromDerivedClass is
    ''' False.
    ''' </summary>
    Public Sub New(Parent As VeltaNoObject,
                   Position As Point,
                   Point1 As Point,
                   Optional SegmentColor As Color = Nothing,
                   Optional LineStyle As LineStyles = LineStyles.Plain,
                   Optional Width As Integer = 1,
                   Optional IsSystem As Boolean = False,
                   Optional [ReadOnly] As Boolean = False,
                   Optional FromDerivedClass As Boolean = False)
        MyBase.New(Parent, "Circle (diameter)", IsSystem, [ReadOnly], True)

        SetPosition(Position, False)

        ' The point is created with Me as its parent; Point1 later reads the second entry of
        ' ConstructionPoints.
        Dim StartConstructionPoint = New VeltaNoConstructionPoint(Me, "Construction Point", Point1.X, Point1.Y, False, False, False)

        If Not SegmentColor.IsEmpty Then
            DrawingLineColor = SegmentColor
        End If

        Me.LineStyle = LineStyle

        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    ''' <summary>
    ''' Starts an empty circle that is marked as in creation. Until a second construction point
    ''' exists, Point1 is Nothing and GetDrawingPath returns Nothing.
    ''' </summary>
    Public Sub New(Parent As VeltaNoObject)
        MyBase.New(Parent, "Circle (diameter)", False, False, True)
        _InCreation = True
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Returns the entry at index 1 of ConstructionPoints and caches it. With fewer than two
    ''' entries it returns Nothing, and because the cache stays empty the lookup is tried again on
    ''' the next read.
    ''' </summary>
    Public ReadOnly Property Point1 As VeltaNoConstructionPoint
        Get
            If _CashedPoint1 Is Nothing Then
                If ConstructionPoints.Count > 1 Then _CashedPoint1 = CType(ConstructionPoints.List(1), VeltaNoConstructionPoint)
            End If

            Return _CashedPoint1
        End Get
    End Property

    ''' <summary>
    ''' Half the bounding-box width, converted to Integer with Visual Basic's round-half-to-even
    ''' rule: a width of 11 gives 5.5, which becomes 6, while a width of 9 gives 4.5, which becomes
    ''' 4.
    ''' </summary>
    Public ReadOnly Property ScaledRadius As Integer
        Get
            Return DisplayedArea.Width / 2
        End Get
    End Property

    ''' <summary>
    ''' Top-left corner of the bounding box plus ScaledRadius on both axes, which relies on the box
    ''' being square. For a box at (10, 20) with width 11, the result is (16, 26).
    ''' </summary>
    Public ReadOnly Property ScaledCenterPoint As Point
        Get
            Return New Point(DisplayedArea.Location.X + ScaledRadius, DisplayedArea.Location.Y + ScaledRadius)
        End Get
    End Property

    ''' <summary>
    ''' A circle is always closed: the getter returns True and assignments are ignored.
    ''' </summary>
    Public Overrides Property Closed As Boolean
        Get
            Return True
        End Get
        Set(value As Boolean)
            'can not set closed
        End Set
    End Property
#End Region

#Region "Functions"

#Region "Overrides's"
    ''' <summary>
    ''' The cached point is cleared only when the base reset succeeds. A False from the base is
    ''' passed straight back, and _CashedPoint1 is left untouched.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False

        _CashedPoint1 = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Adding a construction point can change which entry sits at index 1, so the cached Point1 is
    ''' dropped; other child types leave the cache alone.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)

        Dim AddedPoint = TryCast(AddedObject, VeltaNoConstructionPoint)

        If AddedPoint IsNot Nothing Then _CashedPoint1 = Nothing
    End Sub

    ''' <summary>
    ''' Removing a construction point likewise clears the cache, so Point1 looks the point up again.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)

        Dim RemovedPoint = TryCast(RemovedObject, VeltaNoConstructionPoint)

        If RemovedPoint IsNot Nothing Then _CashedPoint1 = Nothing
    End Sub

    ''' <summary>
    ''' Bounds of DrawingPath converted from RectangleF to Rectangle, with each Single rounded to
    ''' the nearest Integer rather than truncated.
    ''' </summary>
    Protected Overrides Function GetDisplayedArea() As Rectangle
        Dim rectF1 As RectangleF = DrawingPath.GetBounds

        Return New Rectangle(rectF1.Location.X, rectF1.Location.Y, rectF1.Width, rectF1.Height)
    End Function

    ''' <summary>
    ''' Traces a circle through two opposite points of its diameter. Example: start (0, 0) and
    ''' Point1 at (6, 8) give Width 6 and Height 8. Radius becomes 10, the distance between the
    ''' points, and Diameter becomes 5, half of that. The center is (3, 4) and the corner is (-2,
    ''' -1), so the ellipse fills a 10 by 10 square and passes through both points.
    ''' </summary>
    Protected Overrides Function GetDrawingPath(Optional ZoomRatio As Single = 1.0F) As Drawing2D.GraphicsPath
        If Point1 Is Nothing Then Return Nothing

        Dim DrawingPath As New Drawing2D.GraphicsPath
        ' The start point begins at (0, 0), so the path is relative to the object's own position
        ' and shifted only by its mouse offset at this zoom.
        Dim myPoint1 As Point = Nothing
        Dim myPoint2 As Point

        myPoint1.Offset(Position.GetMouseOffSetPoint(ZoomRatio))
        myPoint2 = Point1.StoredPosition
        myPoint2.Offset(Point1.GetMouseOffSetPoint(ZoomRatio))

        NormalisePairOfPoints(myPoint1, myPoint2)

        Dim Width As Integer = myPoint2.X - myPoint1.X
        Dim Height As Integer = myPoint2.Y - myPoint1.Y
        Dim Radius As Double = Math.Sqrt(Width ^ 2 + Height ^ 2)
        Dim Diameter As Double = Radius / 2
        ' The center is the midpoint of the pair, so the order of the two points does not change
        ' the circle.
        Dim myCenterX As Double = myPoint1.X + (myPoint2.X - myPoint1.X) / 2
        Dim myCenterY As Double = myPoint1.Y + (myPoint2.Y - myPoint1.Y) / 2
        Dim MyNewPoint As New Point(myCenterX - Diameter, myCenterY - Diameter)
        Dim MyRectangle As New Rectangle(MyNewPoint, New Size(Radius, Radius))

        DrawingPath.AddEllipse(MyRectangle)

        Return DrawingPath
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Tests the four corners of the displayed area in this context. With a negative selection
    ''' Width, one corner inside is enough for Partial; otherwise all four corners must be inside
    ''' for Complete. On a match, GraphicalContext is added to AlreadySelectedGraphicalContexts,
    ''' which is created first when Nothing is passed and is handed back ByRef.
    ''' </summary>
    Public Overrides Function SelectionAreaHitTest(GraphicalContext As VeltaNoDictionary, SelectionArea As Rectangle, ShowEmptyAttributeNames As Boolean, Optional ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList = Nothing) As VeltaNoGraphicalObject.SelectionAreaResults
        Dim MyContextElement = CType(GraphicalContext.List(0), VeltaNoGraphicalElement)

        If AlreadySelectedGraphicalContexts Is Nothing Then AlreadySelectedGraphicalContexts = New VeltaNoDictionaryList

        Dim nSelectedPoint As Integer

        For Each MyPoint In GetDisplayedAreaCornersPointList(GraphicalContext)
            If IsPointWithinSelectionArea(MyPoint, SelectionArea) Then
                nSelectedPoint += 1

                If SelectionArea.Width < 0 Then
                    AlreadySelectedGraphicalContexts.Add(GraphicalContext)

                    Return VeltaNoGraphicalObject.SelectionAreaResults.Partial
                End If
            End If
        Next

        If nSelectedPoint = 4 Then
            AlreadySelectedGraphicalContexts.Add(GraphicalContext)

            Return VeltaNoGraphicalObject.SelectionAreaResults.Complete
        End If

        Return VeltaNoGraphicalObject.SelectionAreaResults.None
    End Function

    ''' <summary>
    ''' Appends one exported circle after whatever the base export returned. Nothing is added when
    ''' the object is not Printable.
    ''' </summary>
    Public Overrides Function GetExportedObjects(GraphicalContext As VeltaNoDictionary, Optional AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
        AlreadyExportedObjects = MyBase.GetExportedObjects(GraphicalContext, AlreadyExportedObjects)

        If Not Printable Then Return AlreadyExportedObjects

        Dim myPoints As New List(Of Point)
        Dim myCenter As Point = GetContextPosition(GraphicalContext, False, 0)

        Dim myContextScale As Single = GetContextScale(GraphicalContext, False)
        Dim myContextAngle As Integer = GetContextAngle(GraphicalContext, False, False)

        ' The local center is rotated by the context angle, scaled, and then added to the context
        ' position. Example: if rotation yields (0, 10) and the scale is 2, a context position of
        ' (100, 100) gives an exported center of (100, 120).
        Dim myScaledCenterRotatedPoint As Point = GetRotatedPoint(ScaledCenterPoint, myContextAngle)
        Dim myContextCenterPoint As New Point(myCenter.X + CInt(myScaledCenterRotatedPoint.X * myContextScale), myCenter.Y + CInt(myScaledCenterRotatedPoint.Y * myContextScale))

        myPoints.Add(myContextCenterPoint)

        ' The radius gets the same scale but no rotation. Line color and width are read from Me(1,
        ' Nothing).
        Dim circleExportedObject As New VeltaNoExportedCircleObject(myPoints, ScaledRadius * myContextScale, Me(1, Nothing).Color, Me(1, Nothing).Width, LineStyle, Fill, FillColor)

        AlreadyExportedObjects.Add(circleExportedObject)

        Return AlreadyExportedObjects
    End Function

#End Region

#End Region

#Region "Variables"
    Private _CashedPoint1 As VeltaNoConstructionPoint
#End Region

End Class
