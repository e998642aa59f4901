''' <summary>
''' Models a circle whose center is the object's own position and whose rim passes through one child
''' construction point. GetDrawingPath measures the distance between the two points to get the
''' radius. GetDisplayedArea rounds the resulting bounds to integers, and ScaledRadius and
''' ScaledCenterPoint are read from that box. The second point is cached in _CashedPoint1, which is
''' cleared on cache resets and whenever a construction point is added or removed.
''' </summary>
Public Class VeltaNoCircleRadiusObject
    Inherits VeltaNoClosedDrawingObject

#Region "Constructors"
    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Builds a finished circle from a center (Position) and a rim point (Point1). An empty
    ''' SegmentColor keeps the inherited line color. The parent's child-added event is skipped when
    ''' FromDerivedClass is True.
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
        MyBase.New(Parent, "Circle (radius)", IsSystem, [ReadOnly], True)

        SetPosition(Position, False)

        ' The rim point is created with Me as parent; Point1 reads it back from index 1 of
        ' ConstructionPoints.
        Dim StartConstructionPoint = New VeltaNoConstructionPoint(Me, "Construction Point", Point1.X, Point1.Y, False, False, False)

        If Not SegmentColor.IsEmpty Then
            DrawingLineColor = SegmentColor
        End If

        Me.LineStyle = LineStyle

        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    ''' <summary>
    ''' Starts an empty circle marked as in creation. It has no rim point yet, so GetDrawingPath
    ''' returns Nothing until one is added.
    ''' </summary>
    Public Sub New(Parent As VeltaNoObject)
        MyBase.New(Parent, "Circle (radius)", False, False, True)
        _InCreation = True
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Looks up and caches the entry at index 1. When fewer than two construction points exist, it
    ''' returns Nothing and looks again on the next read.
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
    ''' Half the bounding-box width, rounded half-to-even on conversion: a width of 10 gives 5, and
    ''' a width of 7 gives 3.5, which becomes 4.
    ''' </summary>
    Public ReadOnly Property ScaledRadius As Integer
        Get
            Return DisplayedArea.Width / 2
        End Get
    End Property

    ''' <summary>
    ''' Bounding-box corner offset by ScaledRadius on both axes; for a square box at (-5, -5) with
    ''' width 10, the result is (0, 0).
    ''' </summary>
    Public ReadOnly Property ScaledCenterPoint As Point
        Get
            Return New Point(DisplayedArea.Location.X + ScaledRadius, DisplayedArea.Location.Y + ScaledRadius)
        End Get
    End Property

    ''' <summary>
    ''' Fixed as closed; a set has no effect.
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
    ''' Clears the cached rim point only after the base reset reports success, and otherwise returns
    ''' False.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False

        _CashedPoint1 = Nothing

        Return True
    End Function

    ''' <summary>
    ''' A new construction point may shift index 1, so the cached reference is discarded.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)

        Dim AddedPoint = TryCast(AddedObject, VeltaNoConstructionPoint)

        If AddedPoint IsNot Nothing Then _CashedPoint1 = Nothing
    End Sub

    ''' <summary>
    ''' Removal clears the cache for the same reason.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)

        Dim RemovedPoint = TryCast(RemovedObject, VeltaNoConstructionPoint)

        If RemovedPoint IsNot Nothing Then _CashedPoint1 = Nothing
    End Sub

    ''' <summary>
    ''' Rounds the path's floating-point bounds into an integer Rectangle.
    ''' </summary>
    Protected Overrides Function GetDisplayedArea() As Rectangle
        Dim rectF1 As RectangleF = DrawingPath.GetBounds

        Return New Rectangle(rectF1.Location.X, rectF1.Location.Y, rectF1.Width, rectF1.Height)
    End Function

    ''' <summary>
    ''' Draws the circle around the start point, using the distance to the rim point as Radius.
    ''' Example: center (0, 0) and rim point (3, 4) give Width 3 and Height 4, Radius 5 and Diameter
    ''' 10. The corner is (-5, -5), giving a 10 by 10 square. Double values are rounded when they
    ''' become Point and Size members.
    ''' </summary>
    Protected Overrides Function GetDrawingPath(Optional ZoomRatio As Single = 1.0F) As Drawing2D.GraphicsPath
        If Point1 Is Nothing Then Return Nothing

        Dim DrawingPath As New Drawing2D.GraphicsPath
        ' The center starts at (0, 0), so the circle is built around the object's own position
        ' plus its mouse offset.
        Dim myCenter As Point = Nothing
        Dim myRadiusEndPoint As Point

        myCenter.Offset(Position.GetMouseOffSetPoint(ZoomRatio))
        myRadiusEndPoint = Point1.StoredPosition
        myRadiusEndPoint.Offset(Point1.GetMouseOffSetPoint(ZoomRatio))

        Dim Width As Integer = myRadiusEndPoint.X - myCenter.X
        Dim Height As Integer = myRadiusEndPoint.Y - myCenter.Y
        Dim Radius As Double = Math.Sqrt(Width ^ 2 + Height ^ 2)
        Dim Diameter As Double = 2 * Radius
        Dim MyNewPoint As New Point(myCenter.X - Radius, myCenter.Y - Radius)
        Dim MyRectangle As New Rectangle(MyNewPoint, New Size(Diameter, Diameter))

        DrawingPath.AddEllipse(MyRectangle)

        Return DrawingPath
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Selection uses the four corners of the displayed area. A negative selection Width means any
    ''' single corner inside gives Partial, while otherwise all four are needed for Complete. A hit
    ''' records GraphicalContext in the ByRef list, which is created when Nothing is passed.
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
    ''' Keeps the base export's list and adds one circle, unless the object is not Printable.
    ''' </summary>
    Public Overrides Function GetExportedObjects(GraphicalContext As VeltaNoDictionary, Optional AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
        AlreadyExportedObjects = MyBase.GetExportedObjects(GraphicalContext, AlreadyExportedObjects)

        If Not Printable Then Return AlreadyExportedObjects

        Dim myPoints As New List(Of Point)

        ' The context position itself is used as the center, because the drawing path places the
        ' center at the object's own position; no rotation is applied.
        myPoints.Add(GetContextPosition(GraphicalContext, False, 0))

        Dim ContextScale As Single = GetContextScale(GraphicalContext, False)

        ' ScaledRadius is multiplied by the context scale, so a radius of 5 at scale 1.5 exports
        ' 7.5. Color and width come from Me(1, Nothing).
        Dim circleExportedObject As New VeltaNoExportedCircleObject(myPoints, ScaledRadius * ContextScale, Me(1, Nothing).Color, Me(1, Nothing).Width, LineStyle, Fill, FillColor)

        AlreadyExportedObjects.Add(circleExportedObject)

        Return AlreadyExportedObjects
    End Function

#End Region

#End Region

#Region "Variables"
    Private _CashedPoint1 As VeltaNoConstructionPoint
#End Region

End Class
