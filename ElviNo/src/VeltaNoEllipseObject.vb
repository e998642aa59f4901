''' <summary>
''' Models an ellipse whose bounding rectangle has the object's own position and one child
''' construction point as opposite corners. GetDrawingPath turns that pair into an ellipse, or into
''' a straight line when the rectangle would be flat. GetDisplayedArea rounds the path bounds, and
''' both selection and export work from that rectangle. Export keeps the unrotated width and height
''' and passes the context angle along, placing the center at the middle of the rotated rectangle.
''' The second point is cached in _CashedPoint1 and cleared on resets and on construction point
''' changes.
''' </summary>
Public Class VeltaNoEllipseObject
    Inherits VeltaNoClosedDrawingObject

#Region "Constructors"
    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Builds a finished ellipse from two corner points. An empty SegmentColor keeps the inherited
    ''' line color. The parent is notified only when FromDerivedClass is False.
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
        MyBase.New(Parent, "Ellipse", IsSystem, [ReadOnly], True)

        SetPosition(Position, False)

        ' The opposite corner is created with Me as parent and later read through Point1 at index
        ' 1.
        Dim StartConstructionPoint = New VeltaNoConstructionPoint(Me, "Construction Point", Point1.X, Point1.Y, False, False, False)

        If Not SegmentColor.IsEmpty Then
            DrawingLineColor = SegmentColor
        End If

        Me.LineStyle = LineStyle

        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub
    
    ''' <summary>
    ''' Starts an empty ellipse in creation mode; no shape is drawn until a second point exists.
    ''' </summary>
    Public Sub New(Parent As VeltaNoObject)
        MyBase.New(Parent, "Ellipse", False, False, True)
        _InCreation = True
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Cached lookup of the construction point at index 1; it yields Nothing while fewer than two
    ''' entries exist.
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
    ''' An ellipse is always closed; the setter ignores its value.
    ''' </summary>
    Public Overrides Property Closed As Boolean
        Get
            Return True
        End Get
        Set(value As Boolean)
            'can not set closed
        End Set
    End Property

    ''' <summary>
    ''' Overrides Proportionality with the fixed value 0.5.
    ''' </summary>
    Public Overrides ReadOnly Property Proportionality As Single
        Get
            Return 0.5
        End Get
    End Property
#End Region

#Region "Functions"
#Region "Overrides's"
    ''' <summary>
    ''' Drops the cached corner only when the base reset succeeds; a False from the base is returned
    ''' unchanged.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False

        _CashedPoint1 = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Any added construction point invalidates the cached corner.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)

        Dim AddedPoint = TryCast(AddedObject, VeltaNoConstructionPoint)

        If AddedPoint IsNot Nothing Then _CashedPoint1 = Nothing
    End Sub

    ''' <summary>
    ''' Any removed construction point invalidates it too.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)

        Dim RemovedPoint = TryCast(RemovedObject, VeltaNoConstructionPoint)

        If RemovedPoint IsNot Nothing Then _CashedPoint1 = Nothing
    End Sub

    ''' <summary>
    ''' Integer version of the path bounds, with each Single rounded to the nearest whole number.
    ''' </summary>
    Protected Overrides Function GetDisplayedArea() As Rectangle
        Dim rectF1 As RectangleF = DrawingPath.GetBounds

        Return New Rectangle(rectF1.Location.X, rectF1.Location.Y, rectF1.Width, rectF1.Height)
    End Function

    ''' <summary>
    ''' Treats the position and Point1 as opposite corners of the ellipse's rectangle. When they
    ''' share an X or a Y, the rectangle would have zero width or height, so a line between them is
    ''' added instead. Example: (0, 0) and (0, 5) give a line, while (0, 0) and (8, 5) give an
    ''' ellipse in an 8 by 5 box.
    ''' </summary>
    Protected Overrides Function GetDrawingPath(Optional ZoomRatio As Single = 1.0F) As Drawing2D.GraphicsPath
        ' Without a second construction point there is no shape, and Nothing is returned.
        If Point1 Is Nothing Then Return Nothing

        Dim DrawingPath As New Drawing2D.GraphicsPath
        ' The start corner begins at (0, 0), so the shape is relative to the object's own position
        ' plus its mouse offset.
        Dim StartPoint As Point = Nothing
        Dim EndPoint As Point

        StartPoint.Offset(Position.GetMouseOffSetPoint(ZoomRatio))
        EndPoint = Point1.StoredPosition
        EndPoint.Offset(Point1.GetMouseOffSetPoint(ZoomRatio))

        NormalisePairOfPoints(StartPoint, EndPoint)

        ' The one-element array holds the result of the Or, so Contains(True) is True when either
        ' coordinate matches.
        If {StartPoint.X = EndPoint.X Or StartPoint.Y = EndPoint.Y}.Contains(True) Then
            DrawingPath.AddLine(StartPoint, EndPoint)
        Else
            Dim Width As Integer = EndPoint.X - StartPoint.X
            Dim Height As Integer = EndPoint.Y - StartPoint.Y

            Dim MyRectangle As New Rectangle(StartPoint, New Size(Width, Height))

            DrawingPath.AddEllipse(MyRectangle)
        End If

        Return DrawingPath
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Uses the four corners of the displayed area. A negative selection Width makes one corner
    ''' inside enough for Partial; otherwise all four give Complete. Each hit stores
    ''' GraphicalContext in the ByRef list, which is created when Nothing is passed.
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
    ''' Unlike the circle classes, this does not call MyBase.GetExportedObjects; it only creates the
    ''' list when Nothing is passed and returns it untouched when the object is not Printable.
    ''' </summary>
    Public Overrides Function GetExportedObjects(GraphicalContext As VeltaNoDictionary, Optional AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
        If AlreadyExportedObjects Is Nothing Then AlreadyExportedObjects = New List(Of VeltaNoExportedObject)

        If Not Printable Then Return AlreadyExportedObjects

        Dim UnscaledUnrotatedPath As New Drawing2D.GraphicsPath
        Dim UnrotatedPath As New Drawing2D.GraphicsPath
        Dim ContextAngle As Integer
        Dim ContextPosition As Point
        Dim ContextScale As Single

        ' Two paths share the displayed rectangle: one is scaled without rotation to measure the
        ' ellipse's own width and height, and the other is scaled and rotated to locate its
        ' center.
        UnscaledUnrotatedPath.AddRectangle(DisplayedArea)
        UnrotatedPath.AddRectangle(DisplayedArea)

        ContextAngle = GetContextAngle(GraphicalContext, False, False)
        ContextPosition = GetContextPosition(GraphicalContext, False, 0)
        ' GetScaleFactors supplies ContextScale for both transformed paths.
        GetScaleFactors(GraphicalContext, 1.0F, ContextScale, True)

        ' Angle 0 keeps this copy axis-aligned, so its bounds stay the ellipse's own size at any
        ' context angle.
        Dim ScaledAndUnrotatedPath As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(UnscaledUnrotatedPath, ContextScale, 1, 0, ContextPosition, Nothing)
        Dim ScaledAndRotatedPath As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(UnrotatedPath, ContextScale, 1, ContextAngle, ContextPosition, Nothing)

        ' Width and height come from the unrotated copy. For example, a 10 by 20 area scaled by 2
        ' exports 20 by 40 whatever the angle, and the angle is passed separately.
        Dim MyWidthFrom0 As Integer = ScaledAndUnrotatedPath.GetBounds.Width
        Dim MyHeightFrom0 As Integer = ScaledAndUnrotatedPath.GetBounds.Height

        ScaledAndUnrotatedPath.Dispose()

        ' Scans the rotated rectangle's points for their extreme X and Y, seeding the minima and
        ' maxima from the first point.
        Dim minX As Integer = ScaledAndRotatedPath.PathPoints(0).X
        Dim minY As Integer = ScaledAndRotatedPath.PathPoints(0).Y
        Dim maxX As Integer = minX
        Dim maxY As Integer = minY

        For Each myPoint In ScaledAndRotatedPath.PathPoints
            If myPoint.X < minX Then minX = myPoint.X
            If myPoint.Y < minY Then minY = myPoint.Y
            If myPoint.X > maxX Then maxX = myPoint.X
            If myPoint.Y > maxY Then maxY = myPoint.Y
        Next

        ScaledAndRotatedPath.Dispose()

        ' The center is the middle of that extent, rounded half-to-even. Example: minX 10 and maxX
        ' 31 give 10.5 + 10 = 20.5, which becomes 20.
        Dim MyCenterPoint As New Point(((maxX - minX) / 2) + minX, ((maxY - minY) / 2) + minY)

        Dim myPoints As New List(Of Point)

        myPoints.Add(MyCenterPoint)

        ' Exports the center, the unrotated size and the context angle together with line color
        ' and width from Me(1, Nothing).
        AlreadyExportedObjects.Add(New VeltaNoExportedEllipsisObject(myPoints, MyWidthFrom0, MyHeightFrom0, ContextAngle, Me(1, Nothing).Color, Me(1, Nothing).Width, LineStyle, Fill, FillColor))

        Return AlreadyExportedObjects
    End Function

#End Region
#End Region

#Region "Variables"
    Private _CashedPoint1 As VeltaNoConstructionPoint
#End Region

End Class
