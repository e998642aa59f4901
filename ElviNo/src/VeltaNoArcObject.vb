#Region " Imports "

Imports System.Drawing.Drawing2D
Imports WW.Cad.Model
Imports WW.Cad.Model.Entities
Imports WW.Cad.Model.Tables

#End Region

Partial Public Class VeltaNoArcObject
  Inherits VeltaNoDrawingObject

#Region " Class members "

  Private _CashedPoint1 As VeltaNoConstructionPoint
  Private _CashedPoint2 As VeltaNoConstructionPoint

  Private _StartAngle As Single
  Private _SweepAngle As Single
  Private _UnscaledRadius As Integer
  Private _RelativeCenter As Point

#End Region

#Region " Properties "

  Public ReadOnly Property Point1 As VeltaNoConstructionPoint
    Get
      ' The cache is filled only once the point exists, so a call made while the arc has one point
      ' returns Nothing and the next call tries again.
      SyncLock Me
        If _CashedPoint1 Is Nothing Then
          If ConstructionPoints.Count > 1 Then
            ' Point1 is always the construction point at list index 1. Any change to the list must
            ' clear this cache, because the indexes shift.
            _CashedPoint1 = DirectCast(ConstructionPoints.List(1), VeltaNoConstructionPoint)
          End If
        End If
        Return _CashedPoint1
      End SyncLock
    End Get
  End Property

  ''' <summary>
  ''' Point2 is the construction point at list index 2. It stays Nothing until a third point exists.
  ''' </summary>
  Public ReadOnly Property Point2 As VeltaNoConstructionPoint
    Get
      SyncLock Me
        If _CashedPoint2 Is Nothing Then
          If ConstructionPoints.Count > 2 Then
            _CashedPoint2 = DirectCast(ConstructionPoints.List(2), VeltaNoConstructionPoint)
          End If
        End If
        Return _CashedPoint2
      End SyncLock
    End Get
  End Property

  Public ReadOnly Property StartAngle As Single
    Get
      Return _StartAngle
    End Get
  End Property

  Public ReadOnly Property SweepAngle As Single
    Get
      Return _SweepAngle
    End Get
  End Property

  Public ReadOnly Property Radius As Integer
    Get
      Return _UnscaledRadius
    End Get
  End Property

  Default Public ReadOnly Property ScaledRadius(ByVal GraphicalContext As VeltaNoDictionary) As Integer
    Get
      Dim ContextScale As Single = GetContextScale(GraphicalContext, False)
      ' CInt rounds half to even: a scale of 1.5 on a radius of 7 gives 10.5, which becomes 10.
      Return CInt(ContextScale * _UnscaledRadius)
    End Get
  End Property

  Public ReadOnly Property RelativeCenter As Point
    Get
      Return _RelativeCenter
    End Get
  End Property

#End Region

#Region " Constructor "

  ''' <summary>
  ''' Creates a blank arc, with no child, used before importing
  ''' </summary>
  ''' <param name="BlankCreationFlag">Blank creation flag</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
    MyBase.New(BlankCreationFlag)
  End Sub

  ''' <summary>
  ''' Creates an arc with construction points based on 3 points
  ''' </summary>
  ''' <param name="Parent">Parent in which to create the arc</param>
  ''' <param name="Position">Mouse down position, start of arc</param>
  ''' <param name="Point1">Second point of arc</param>
  ''' <param name="Point2">Third point of arc</param>
  ''' <param name="SegmentColor">Segments color if different from parent default color</param>
  ''' <param name="LineStyle">Segments style</param>
  ''' <param name="Width">Width</param>
  ''' <param name="IsSystem">Says if the object is a system object or not</param>
  ''' <param name="ReadOnly">Says if the object is read only or not</param>
  ''' <param name="FromDerivedClass">Says if called from deriveive class, in which case the child must be registered to parent before actual class new() call to control properties in advance</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal Parent As VeltaNoObject, _
                 ByVal Position As Point, _
                 ByVal Point1 As Point, _
                 ByVal Point2 As Point, _
                 Optional ByVal SegmentColor As System.Drawing.Color = Nothing, _
                 Optional ByVal LineStyle As LineStyles = LineStyles.Plain, _
                 Optional ByVal Width As Integer = 1, _
                 Optional ByVal IsSystem As Boolean = False, _
                 Optional ByVal [ReadOnly] As Boolean = False, _
                 Optional ByVal FromDerivedClass As Boolean = False)

    ' Execute common initializations + gives back control to parent
    MyBase.New(Parent, "Arc", IsSystem, [ReadOnly], True)

    ' Add points
    SetPosition(Position, False)
    Dim Pt1 As New VeltaNoConstructionPoint(Me, "Construction Point", Point1.X, Point1.Y, False, False, False)
    Dim Pt2 As New VeltaNoConstructionPoint(Me, "Construction Point", Point2.X, Point2.Y, False, False, False)

    ' Initialize properties
    If Not SegmentColor.IsEmpty Then Me.DrawingLineColor = SegmentColor
    Me.LineStyle = LineStyle

    ' Add this object to the children list of the parent
    If Not FromDerivedClass Then
      Parent.RaiseEvent_ObjectChildAdded(Me)
    End If

  End Sub

  Public Sub New(ByVal Parent As VeltaNoObject)
    MyBase.New(Parent, "Arc", False, False, True)
    Me._InCreation = True
  End Sub

#End Region

#Region " Methods to reset cash "

  Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
    SyncLock Me

      If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
      ' Both cached points are dropped only when the base reset succeeds. When it returns False,
      ' the caches are left untouched.
      _CashedPoint1 = Nothing
      _CashedPoint2 = Nothing

    End SyncLock
    Return True
  End Function

  Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
    MyBase.AddObjectToChildrenCashes(AddedObject)
    ' Adding or removing any construction point can shift the list indexes that Point1 and Point2
    ' read. Both caches are cleared so they are looked up again.
    If TypeOf AddedObject Is VeltaNoConstructionPoint Then
      _CashedPoint1 = Nothing
      _CashedPoint2 = Nothing
    End If
  End Sub

  Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
    MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
    If TypeOf RemovedObject Is VeltaNoConstructionPoint Then
      _CashedPoint1 = Nothing
      _CashedPoint2 = Nothing
    End If
  End Sub

#End Region

#Region " Adapt drawing path coordinates relative to parent "

  ''' <summary>
  ''' Get display rectangle
  ''' </summary>
  ''' <returns>Displayed rectangle</returns>
  ''' <remarks></remarks>
  Protected Overrides Function GetDisplayedArea() As Rectangle
    Dim rFloat As RectangleF = DrawingPath.GetBounds
    Return New Rectangle(CInt(rFloat.Location.X), CInt(rFloat.Location.Y), CInt(rFloat.Width), CInt(rFloat.Height))
  End Function

#End Region

#Region " Path calculations "

  Protected Overrides Function GetDrawingPath(Optional ByVal ZoomRatio As Single = 1.0!) As GraphicsPath

    ' With no construction points there is nothing to draw. Nothing is returned here, while a
    ' failure further down returns an empty path.
    If ConstructionPoints.Count = 0 Then Return Nothing
    Dim NewPath As New GraphicsPath

    ' Initialize angles to minimum in case of failure
    _StartAngle = 0
    ' The angles go back to 0 before every rebuild, so any line result leaves zero angles for
    ' export. The centre and radius keep their values from the last arc.
    _SweepAngle = 0

    Try
      Select Case ConstructionPoints.Count

        ' During creation only two points exist, so a straight line from the origin is drawn as a
        ' preview.
        Case 2
          Dim StartPoint As New Point(0, 0)
          StartPoint.Offset(Point1.GetMouseOffSetPoint(ZoomRatio))
          NewPath.AddLine(Point.Empty, StartPoint)

        Case 3
          Dim CenterPoint As New Point(0, 0)
          Dim Rad As Integer
          Dim StartPoint As New Point(0, 0)
          StartPoint.Offset(Position.GetMouseOffSetPoint(ZoomRatio))
          Dim EndPoint1 As Point = Point1.StoredPosition
          EndPoint1.Offset(Point1.GetMouseOffSetPoint(ZoomRatio))
          Dim EndPoint2 As Point = Point2.StoredPosition
          EndPoint2.Offset(Point2.GetMouseOffSetPoint(ZoomRatio))

          ' Check for trivial case of line
          Select Case CircleFromPointsOnCircumference(StartPoint, EndPoint1, EndPoint2, CenterPoint, Rad)

            Case ArcCalculationResult.Line
              NewPath.AddLine(StartPoint, EndPoint1)
              NewPath.AddLine(EndPoint1, EndPoint2)

            Case ArcCalculationResult.Arc
              _RelativeCenter = CenterPoint
              _UnscaledRadius = Rad

              ' Exclude straight lines
              If Rad > 100000 Then
                NewPath.AddLine(StartPoint, EndPoint2)
                NewPath.StartFigure()
                NewPath.AddLine(StartPoint, EndPoint1)
              Else

                ' Calculate path
                Dim DoubleRad As Double = 2 * Rad
                ' The square that encloses the circle: a centre of (50,40) with radius 10 gives
                ' the rectangle (40,30,20,20).
                Dim ArcPoint As Point = New Point(CenterPoint.X - Rad, CenterPoint.Y - Rad)
                Dim rect As New Rectangle(ArcPoint, New Size(DoubleRad, DoubleRad))

                ' Determine from which point to start, so that the arc passes through the middle point
                Dim Angle1 As Double = GetAngleBetweenLines(StartPoint, EndPoint1, EndPoint2, False)
                Dim FromPoint As Point
                Dim ToPoint As Point
                ' The arc always runs between StartPoint and EndPoint2. Only the direction is
                ' swapped, which changes which side of the circle the sweep covers.
                If Angle1 > 180 Then
                  FromPoint = StartPoint
                  ToPoint = EndPoint2
                Else
                  FromPoint = EndPoint2
                  ToPoint = StartPoint
                End If

                ' Back compute starting angle
                Dim AnglePoint As Point = New Point(CenterPoint.X + 100, CenterPoint.Y)
                Dim ComputedStartAngle As Single = GetAngleBetweenLines(AnglePoint, CenterPoint, FromPoint, False)

                ' Back compute sweep angle
                Dim ComputedSweepAngle As Single = GetAngleBetweenLines(FromPoint, CenterPoint, ToPoint, False)

                ' Cases where sweep angle ~ 360° : separate the arc into two lines
                If Math.Abs(360.0! - ComputedSweepAngle) <= 1.0! Then
                  NewPath.AddLine(StartPoint, EndPoint2)
                  NewPath.StartFigure()
                  NewPath.AddLine(StartPoint, EndPoint1)
                Else

                  ' Add this arc to the path
                  _StartAngle = ComputedStartAngle
                  _SweepAngle = ComputedSweepAngle
                  ' StartAngle and SweepAngle are stored before AddArc, so export uses the same
                  ' angles as the drawn path.
                  NewPath.AddArc(rect, StartAngle, SweepAngle)

                End If

              End If

          End Select

      End Select

    Catch ex As Exception
      ' Should not happen, just return empty path, but it happens sometimes...
      Return New GraphicsPath
    End Try

    Return NewPath
  End Function

#End Region

#Region " Selection area "

  Public Overrides Function SelectionAreaHitTest(ByVal GraphicalContext As VeltaNoDictionary, _
                                                 ByVal SelectionArea As Rectangle, _
                                                 ByVal ShowEmptyAttributeNames As Boolean, _
                                                 Optional ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList = Nothing) As SelectionAreaResults

    ' The first entry of the context must be a VeltaNoGraphicalElement, otherwise DirectCast
    ' throws.
    Dim CurrentGraphicalContext As VeltaNoGraphicalElement = DirectCast(GraphicalContext.List(0), VeltaNoGraphicalElement)
    If AlreadySelectedGraphicalContexts Is Nothing Then AlreadySelectedGraphicalContexts = New VeltaNoDictionaryList

    ' Calculate points in selection rectangle
    Dim NbPoints As Integer
    For Each Pt As VeltaNoConstructionPoint In ConstructionPoints.List
      If IsPointWithinSelectionArea(Pt(CurrentGraphicalContext, False, True, 0), SelectionArea) Then
        NbPoints += 1
        ' Avoid partial selection if cross selection is activated
        If SelectionArea.Width < 0 Then
          AlreadySelectedGraphicalContexts.Add(GraphicalContext)
          Return SelectionAreaResults.Partial
        End If
      End If
    Next

    ' If 3 points, object entirely selected
    If NbPoints = 3 Then
      AlreadySelectedGraphicalContexts.Add(GraphicalContext)
      Return SelectionAreaResults.Complete
    End If

    Return SelectionAreaResults.None
  End Function

#End Region

#Region " Circle computation "

  ''' <summary>
  ''' Since in CAD software everything is reduced to coordinate geometry
  ''' here we have a procedure to determine a circle's
  ''' center and radius from three points
  ''' </summary>
  ''' <param name="Position"></param>
  ''' <param name="Point1"></param>
  ''' <param name="Point2"></param>
  ''' <param name="Center"></param>
  ''' <returns></returns>
  ''' <remarks>Modified to return radius</remarks>
  Private Function CircleFromPointsOnCircumference(ByVal Position As Point, _
                                                   ByVal Point1 As Point, _
                                                   ByVal Point2 As Point, _
                                                   ByRef Center As Point, _
                                                   ByRef Radius As Integer) As ArcCalculationResult

    Dim xDone As Boolean = False
    Dim yDone As Boolean = False
    Dim m1MinDone As Boolean = False
    Dim m2MinDone As Boolean = False
    Dim m1NormalDone As Boolean = False
    Dim m2NormalDone As Boolean = False

    ' The points were inputed as ints so their 
    ' middles on the segments are rounded
    Dim MiddleX1 As Integer = CInt(Position.X + ((Point1.X - Position.X) / 2))
    Dim MiddleY1 As Integer = CInt(Position.Y + ((Point1.Y - Position.Y) / 2))
    Dim MiddlePoint1 As New Point(MiddleX1, MiddleY1)
    Dim MiddleX2 As Integer = CInt(Point1.X + ((Point2.X - Point1.X) / 2))
    Dim MiddleY2 As Integer = CInt(Point1.Y + ((Point2.Y - Point1.Y) / 2))
    Dim MiddlePoint2 As New Point(MiddleX2, MiddleY2)

    ' They will be populated
    Dim m1Min As Double
    Dim m2Min As Double
    Dim m1Normal As Double
    Dim m2Normal As Double
    Dim x As Double
    Dim y As Double

    ' First segment's normal and minimum
    ' Perpendicular test, avoid division by zero in that case
    If Math.Abs(Position.Y - Point1.Y) > 0.01 Then
      m1Normal = -(Position.X - Point1.X) / (Position.Y - Point1.Y)
      m1NormalDone = True

      ' If P0 aligned with P1
      If Math.Abs(Position.X - Point1.X) < 0.01 Then
        y = MiddleY1
        yDone = True
      End If

    Else
      m1Min = MiddleX1
      m1MinDone = True
      x = MiddleX1
      xDone = True
    End If

    ' Second segment's normal and minimum
    ' Perpendicular test, if P1 is aligned with P2, we will have a problem
    If Math.Abs(Point2.Y - Point1.Y) > 0.01 Then
      m2Normal = -(Point2.X - Point1.X) / (Point2.Y - Point1.Y)
      m2NormalDone = True

      ' If P1 aligned with P2
      If Math.Abs(Point2.X - Point1.X) < 0.01 Then
        y = MiddleY2
        yDone = True
      End If
    Else
      m2Min = MiddleX2
      m2MinDone = True
      x = MiddleX2
      xDone = True
    End If

    ' Test if the arc is indeed a line
    If ((Math.Abs(m1Normal - m2Normal) < 0.01) And m1NormalDone And m2NormalDone) OrElse (Not m1NormalDone And Not m2NormalDone) Then
      Return ArcCalculationResult.Line
    End If

    ' Min equations
    If Not m1MinDone Then
      ' This is the intercept b of the bisector y = m*x + b through the middle point.
      m1Min = MiddlePoint1.Y - (m1Normal * MiddlePoint1.X)
      m1MinDone = True
    End If
    If Not m2MinDone Then
      m2Min = MiddlePoint2.Y - (m2Normal * MiddlePoint2.X)
      m2MinDone = True
    End If

    ' Normal equations
    If Not xDone Then
      ' This is where the two bisectors cross. For (0,0), (2,2) and (4,0) the slopes are -1 and 1
      ' and the intercepts 2 and -2, which gives x = 2 and y = 0.
      x = (m2Min - m1Min) / (m1Normal - m2Normal)
    End If
    If Not yDone Then
      If m1NormalDone Then
        y = (m1Normal * x) + m1Min
      Else
        y = (m2Normal * x) + m2Min
      End If
    End If

    ' The centre is rounded to whole units. In the example above it is (2,0), with radius 2.
    Center = New Point(CInt(x), CInt(y))

    ' Compute radius: Take the distance between center and start point
    Dim LR As Integer = Center.X - Position.X
    Dim RAD As Integer = Center.Y - Position.Y
    ' The radius is measured to the start point only: a centre of (3,4) and a start of (0,0) give
    ' 5.
    Radius = CInt(Math.Sqrt(Math.Pow(LR, 2) + Math.Pow(RAD, 2)))

    Return ArcCalculationResult.Arc
  End Function

#End Region

#Region " Constraints "

  Public Overrides Function CanDeleteConstructionPoint(ByVal ChildConstructionPoint As VeltaNoConstructionPoint) As Boolean
    Select Case True

      ' Start point cannot be deleted
      Case ChildConstructionPoint Is Position
        ' The position point anchors the arc and can never be removed.
        Return False

      ' Less than 3 constructoin points is not allowed
      Case ConstructionPoints.Count < 3, Not InCreation
        ' With fewer than three points, no point may be deleted. A finished arc keeps its three;
        ' only while it is being created may its third point be taken back.
        Return False

    End Select
    Return True
  End Function

#End Region

#Region " Exporting "

  ''' <summary>
  ''' Returns the list of exported objects
  ''' </summary>
  ''' <param name="GraphicalContext">Graphical context to use</param>
  ''' <param name="AlreadyExportedObjects">List of already exported objects to which add the objeccts (nothing by default, in which case the function creates it)</param>
  ''' <returns>Filled list of objects</returns>
  ''' <remarks></remarks>
  Public Overrides Function GetExportedObjects(ByVal GraphicalContext As VeltaNoDictionary, _
                                               Optional ByVal AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
    ' Initialization
    AlreadyExportedObjects = MyBase.GetExportedObjects(GraphicalContext, AlreadyExportedObjects)

    ' Export only printable objects
    If Not Me.Printable Then Return AlreadyExportedObjects

    ' Build points list and arc angles
    Dim Pts As New List(Of Point)
    Dim ObjectPosition As Point = Me.GetContextPosition(GraphicalContext, False, 0)
    Dim ContextScale As Single = GetContextScale(GraphicalContext, False)
    Dim ContextAngle As Integer = GetContextAngle(GraphicalContext, False, False)

    ' Rotate center
    Dim UnrotatedLocalCenter As New Point(CInt(ContextScale * RelativeCenter.X), CInt(ContextScale * RelativeCenter.Y))
    Dim LocalCenter As Point = VeltaNoGraphicalElement.RotatePoint(UnrotatedLocalCenter, ContextAngle)

    Dim Center As New Point(ObjectPosition.X + LocalCenter.X, ObjectPosition.Y + LocalCenter.Y)
    ' Rotation shifts only where the arc starts. The sweep and the scaled radius stay the same.
    Dim RotatedStartAngle As Single = StartAngle + ContextAngle
    Dim RotatedSweepAngle As Single = SweepAngle

    Pts.Add(Center)
    Dim ExportedArc As New VeltaNoExportedArcObject(Pts, _
                                                   Me.ScaledRadius(GraphicalContext), _
                                                   RotatedStartAngle, _
                                                   RotatedSweepAngle, _
                                                   Me.DrawingLineColor, _
                                                   Me.LineThickness, _
                                                   Me.LineStyle)

    ' Add to the list of exported objects
    AlreadyExportedObjects.Add(ExportedArc)
    Return AlreadyExportedObjects

  End Function

#End Region

End Class
