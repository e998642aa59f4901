''' <summary>
''' Models a cardinal-spline curve through an ordered list of points. The first point is the
''' object's own position and each later one is a child construction point. GetDrawingPath walks
''' those points in order to build the curve and closes it when Closed is True. Selection tests the
''' construction points themselves rather than a bounding box. CanDeleteConstructionPoint keeps
''' enough points for the path to stay a curve, and export lists every construction point's position
''' in the given context.
''' </summary>
Public Class VeltaNoSplineObject
    Inherits VeltaNoClosedDrawingObject

#Region "Constructors"
    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Builds a spline from Points. Item 0 becomes the object's position and items 1 onward become
    ''' construction points in order. With Points as Nothing, the object is marked as in creation
    ''' instead. An empty list sets neither the position nor any points, and it does not mark the
    ''' object as in creation.
    ''' </summary>
    Public Sub New(Parent As VeltaNoObject,
                   Optional Points As Generic.List(Of Point) = Nothing,
                   Optional SegmentColor As Color = Nothing,
                   Optional LineStyle As LineStyles = LineStyles.Plain,
                   Optional Width As Integer = 1,
                   Optional IsSystem As Boolean = False,
                   Optional [ReadOnly] As Boolean = False,
                   Optional FromDerivedClass As Boolean = False)
        MyBase.New(Parent, "Spline", IsSystem, [ReadOnly], True)

        If Points IsNot Nothing Then
            If Points.Count > 0 Then SetPosition(Points(0), False)

            ' With fewer than two points this loop does not run, for example 1 To 0.
            For I = 1 To Points.Count - 1
                Dim MyPoint = Points(I)
                Dim ConstructionPoint As New VeltaNoConstructionPoint(Me, "Construction Point", MyPoint.X, MyPoint.Y, False, False, False)
            Next
        Else
            _InCreation = True
        End If

        If Not SegmentColor.IsEmpty Then
            DrawingLineColor = SegmentColor
        End If

        Me.LineStyle = LineStyle

        ' The parent's child-added event is raised only when FromDerivedClass is False.
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub
#End Region

#Region "Functions"

#Region "Overrides's"
    Protected Overrides Function GetDisplayedArea() As Rectangle
        Dim rectF1 As RectangleF = DrawingPath.GetBounds

        Return New Rectangle(rectF1.Location.X, rectF1.Location.Y, rectF1.Width, rectF1.Height)
    End Function

    ''' <summary>
    ''' Builds an array with one slot per construction point. Slot 0 is the object's own position at
    ''' (0, 0) plus its mouse offset, in place of entry 0 of ConstructionPoints; slots 1 onward are
    ''' the later entries' stored positions plus their offsets. The curve therefore passes through
    ''' the points in list order.
    ''' </summary>
    Protected Overrides Function GetDrawingPath(Optional ZoomRatio As Single = 1.0F) As Drawing2D.GraphicsPath
        If ConstructionPoints.Count = 0 Then Return Nothing

        Dim DrawingPath As New Drawing2D.GraphicsPath

        ' cnt is the highest array index, so three construction points give slots 0 to 2.
        Dim cnt As Integer = ConstructionPoints.Count - 1
        Dim myControlPoints(cnt) As Point

        myControlPoints(0) = Nothing
        myControlPoints(0).Offset(Position.GetMouseOffSetPoint(ZoomRatio))

        For I = 1 To myControlPoints.GetUpperBound(0)
            Dim MyConstructionPoint As VeltaNoConstructionPoint = CType(ConstructionPoints.List(I), VeltaNoConstructionPoint)
            Dim myEndPoint As Point = MyConstructionPoint.StoredPosition
            myEndPoint.Offset(MyConstructionPoint.GetMouseOffSetPoint(ZoomRatio))

            myControlPoints(I) = myEndPoint
        Next

        ' AddCurve needs at least two points, so a single-point spline leaves the path empty.
        If cnt > 0 Then DrawingPath.AddCurve(myControlPoints)

        ' Closed comes from the base class here, so the same points can give an open or a closed
        ' curve.
        If Closed Then DrawingPath.CloseFigure()

        Return DrawingPath
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Tests each construction point's position in this context. A negative selection Width gives
    ''' Partial as soon as one point is inside; otherwise every point must be inside for Complete.
    ''' Hits add GraphicalContext to the ByRef list, which is created when Nothing is passed.
    ''' </summary>
    Public Overrides Function SelectionAreaHitTest(GraphicalContext As VeltaNoDictionary, SelectionArea As Rectangle, ShowEmptyAttributeNames As Boolean, Optional ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList = Nothing) As VeltaNoGraphicalObject.SelectionAreaResults
        Dim MyContextElement = CType(GraphicalContext.List(0), VeltaNoGraphicalElement)

        If AlreadySelectedGraphicalContexts Is Nothing Then AlreadySelectedGraphicalContexts = New VeltaNoDictionaryList

        Dim nSelectedPoint As Integer

        For Each MyChildConstructionPoint As VeltaNoConstructionPoint In ConstructionPoints.List
            If IsPointWithinSelectionArea(MyChildConstructionPoint(MyContextElement, False, True, 0), SelectionArea) Then
                nSelectedPoint += 1

                If SelectionArea.Width < 0 Then
                    AlreadySelectedGraphicalContexts.Add(GraphicalContext)

                    Return VeltaNoGraphicalObject.SelectionAreaResults.Partial
                End If
            End If
        Next

        ' Complete requires the count of hits to equal the number of construction points.
        If nSelectedPoint = ConstructionPoints.Count Then
            AlreadySelectedGraphicalContexts.Add(GraphicalContext)

            Return VeltaNoGraphicalObject.SelectionAreaResults.Complete
        End If

        Return VeltaNoGraphicalObject.SelectionAreaResults.None
    End Function

    ''' <summary>
    ''' Deletion is allowed only with more than two points, so at least two remain and
    ''' GetDrawingPath still has enough points for AddCurve.
    ''' </summary>
    Public Overrides Function CanDeleteConstructionPoint(ChildConstructionPoint As VeltaNoConstructionPoint) As Boolean
        If ConstructionPoints.Count > 2 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Adds one spline to the base export's list, unless the object is not Printable.
    ''' </summary>
    Public Overrides Function GetExportedObjects(GraphicalContext As VeltaNoDictionary, Optional AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
        AlreadyExportedObjects = MyBase.GetExportedObjects(GraphicalContext, AlreadyExportedObjects)

        If Not Printable Then Return AlreadyExportedObjects

        Dim myPoints As New List(Of Point)

        For Each myChildConstructionPoint As VeltaNoConstructionPoint In ConstructionPoints.List
            Dim myConstructionPoint As VeltaNoConstructionPoint = myChildConstructionPoint
            ' Each point is positioned through a new VeltaNoDictionary built from GraphicalContext
            ' with that point added, so its position is resolved within the spline's context.
            Dim myGraphicalContext As New VeltaNoDictionary(GraphicalContext)

            myGraphicalContext.Add(myConstructionPoint, "")
            myPoints.Add(myConstructionPoint.GetContextPosition(myGraphicalContext, False, 0))
        Next

        Dim splineExportedObject As New VeltaNoExportedSplineObject(myPoints, Me(1, Nothing).Color, Me(1, Nothing).Width, LineStyle, Closed, Fill, FillColor)

        AlreadyExportedObjects.Add(splineExportedObject)

        Return AlreadyExportedObjects
    End Function

#End Region

#End Region

End Class
