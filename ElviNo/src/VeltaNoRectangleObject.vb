' Models a closed rectangle spanned by the object's own position and a second construction point,
' drawn as a rounded rectangle whose corner radius is kept in a class property definition.
' GetDrawingPath turns the two points, shifted by their mouse offsets at the zoom ratio, into a
' GraphicsPath that then drives the displayed area, area selection, export as a closed polyline
' and GetRectanglePath. The cached Point1 and the cached radius definition are cleared by
' ResetCashedValues, child changes and property updates, so the next read fetches them again.
Imports WW.Cad.Drawing
Imports System.Drawing.Drawing2D

Public Class VeltaNoRectangleObject
  Inherits VeltaNoClosedDrawingObject

#Region "New"

  Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
    MyBase.New(BlankCreationFlag)
  End Sub

  Public Sub New(ByVal Parent As VeltaNoObject, Position As Point,
                 ByVal Point1 As Point,
                 Optional ClassName As String = "Rectangle object",
                 Optional ByVal SegmentColor As Color = Nothing,
                 Optional ByVal LineStyle As LineStyles = LineStyles.Plain,
                 Optional ByVal Width As Integer = -1,
                 Optional IsSystem As Boolean = False,
                 Optional ByVal [ReadOnly] As Boolean = False,
                 Optional ByVal FromDerivedClass As Boolean = False)
    MyBase.New(Parent, ClassName, IsSystem, [ReadOnly], True)

    SetPosition(Position, False)
    ' The construction point gets this rectangle as its parent and supplies the opposite corner.
    Dim NewPoint1 As New VeltaNoConstructionPoint(Me, "Construction Point", Point1.X, Point1.Y, False, False, False)

    ' An omitted color arrives as an empty Color, so the inherited line color is kept; a Width of
    ' -1 likewise keeps the inherited line width.
    If Not SegmentColor.IsEmpty Then DrawingLineColor = SegmentColor
    Me.LineStyle = LineStyle
    If Not Width = -1 Then LineWidth = Width

    ' Derived classes pass True so they can raise the child-added event themselves once their own
    ' setup is done.
    If FromDerivedClass = False Then Parent.RaiseEvent_ObjectChildAdded(Me)
  End Sub

  'special factory
  Public Sub New(ByVal Parent As VeltaNoObject, Optional ClassName As String = "Rectangle object")
    ' Creates no construction points and only marks the object as in creation, so Point1 and the
    ' drawing path stay empty until points are added.
    MyBase.New(Parent, ClassName, False, False, True)
    _InCreation = True
  End Sub

#End Region

#Region "Properties"

  Public ReadOnly Property Point1 As VeltaNoConstructionPoint
    Get
      ' Point1 is cached only once there are at least two construction points; before that,
      ' Nothing is returned and the lookup is retried on the next call.
      If _CashedPoint1 Is Nothing Then
        If ConstructionPoints.Count > 1 Then _CashedPoint1 = CType(ConstructionPoints.List(1), VeltaNoConstructionPoint)
      End If
      Return _CashedPoint1
    End Get
  End Property

  Public Overrides Property Closed() As Boolean
    Get
      Return True
    End Get
    Set(ByVal value As Boolean)
    End Set
  End Property

  Public Property ChamferedCornerRadius() As Integer
    Get
      ' A non-empty definition reference marks the cached radius as valid, so the stored value is
      ' read only once per definition.
      If _CashedChamferedCornerRadiusPropertyDefinition Is Nothing Then
        _CashedChamferedCornerRadiusPropertyDefinition = [Class]("Chamfered Corner Radius", True)
        _CashedChamferedCornerRadius = CInt(_CashedChamferedCornerRadiusPropertyDefinition.GetValue(Me, True))
      End If
      Return _CashedChamferedCornerRadius
    End Get
    Set(ByVal value As Integer)
      If Not value = _CashedChamferedCornerRadius Then
        If value < 0 Then value = 0

        Dim NewMaximum As Double
        ' Clamps to half the shorter side of the displayed area: for 100 x 40 the maximum is 20,
        ' so 30 becomes 20, and negative values become 0.
        If DisplayedArea.Width < DisplayedArea.Height Then NewMaximum = DisplayedArea.Width / 2 Else NewMaximum = DisplayedArea.Height / 2
        If value > NewMaximum Then value = CInt(NewMaximum)

        [Class]("Chamfered Corner Radius", True).SetValue(Me, value.ToString, True, False)
        ' Clearing the definition makes the getter read back the value just stored.
        _CashedChamferedCornerRadiusPropertyDefinition = Nothing
      End If
    End Set
  End Property

#End Region

#Region "Methods"

  Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
    If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False

    _CashedPoint1 = Nothing
    _CashedChamferedCornerRadiusPropertyDefinition = Nothing

    Return True
  End Function

  Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
    MyBase.AddObjectToChildrenCashes(AddedObject)
    ' Only children that are not construction points clear the cached Point1.
    If TypeOf AddedObject Is VeltaNoConstructionPoint Then
    Else
      _CashedPoint1 = Nothing
    End If
  End Sub

  Public Overrides Sub RemoveObjectFromChildrenCashes(RemovedObject As VeltaNoObject)
    MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
    If TypeOf RemovedObject Is VeltaNoConstructionPoint Then
    Else
      _CashedPoint1 = Nothing
    End If
  End Sub

  Public Overrides Sub UpdateCashedProperty(ReferencePropertyDefinition As VeltaNoPropertyDefinition)
    MyBase.UpdateCashedProperty(ReferencePropertyDefinition)

    ' Matched by reference; the graphics caches are reset so the path is rebuilt with the new
    ' radius.
    If ReferencePropertyDefinition Is _CashedChamferedCornerRadiusPropertyDefinition Then
      _CashedChamferedCornerRadiusPropertyDefinition = Nothing
      ResetGraphicalCashes(False, Nothing)
    End If
  End Sub

  Protected Overrides Function GetDisplayedArea() As Rectangle
    ' Bounds of the drawing path, cut to whole numbers.
    Dim path = DrawingPath.GetBounds()
    Return New Rectangle(CInt(path.Location.X), CInt(path.Location.Y), CInt(path.Width), CInt(path.Height))
  End Function

  Protected Overrides Function GetDrawingPath(Optional ByVal ZoomRatio As Single = 1) As System.Drawing.Drawing2D.GraphicsPath

    If ConstructionPoints.Count = 0 Then Return Nothing

    ' The start corner begins at (0,0), so the path is relative to the object's position, while
    ' the end corner uses Point1's stored position.
    Dim StartPoint = New Point : StartPoint.Offset(Position.GetMouseOffSetPoint(ZoomRatio))
    Dim EndPoint = Point1.StoredPosition : EndPoint.Offset(Point1.GetMouseOffSetPoint(ZoomRatio))

    NormalisePairOfPoints(StartPoint, EndPoint)

    Dim NoCorners = True
    ' NoCorners is always True, so a zero width or height gives a plain line: start (0,0) and end
    ' (0,50) produce one segment.
    Dim NoLine = (StartPoint.X = EndPoint.X) Or (StartPoint.Y = EndPoint.Y)
    If NoCorners = NoLine Then
      Dim Path As New System.Drawing.Drawing2D.GraphicsPath
      Path.AddLine(StartPoint, EndPoint)
      Return Path
    End If

    ' With start (0,0) and end (100,40) this gives a 100 x 40 rectangle rounded by
    ' ChamferedCornerRadius.
    Dim Width As Integer = EndPoint.X - StartPoint.X
    Dim Height As Integer = EndPoint.Y - StartPoint.Y
    Dim RectangleArea As New Rectangle(StartPoint, New Size(Width, Height))
    Return VeltaNoCommonControlTools.GetRoundedRectangleGraphicsPath(RectangleArea, ChamferedCornerRadius)

  End Function

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    MyBase.Dispose(disposing)
  End Sub

  Public Overrides Function SelectionAreaHitTest(ByVal GraphicalContext As VeltaNoDictionary, ByVal SelectionArea As Rectangle, ByVal ShowEmptyAttributeNames As Boolean, Optional ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList = Nothing) As SelectionAreaResults

    'we use the only possible line for a given context
    Dim Line As VeltaNoGraphicalElement = CType(GraphicalContext.List(0), VeltaNoGraphicalElement)

    ' Created here so a caller passing nothing still gets the list back through the ByRef
    ' argument.
    If AlreadySelectedGraphicalContexts Is Nothing Then AlreadySelectedGraphicalContexts = New VeltaNoDictionaryList

    Dim PointsInside As Integer
    For Each Point In GetDisplayedAreaCornersPointList(GraphicalContext)
      If IsPointWithinSelectionArea(Point, SelectionArea) Then
        PointsInside += 1
        ' With a negative selection width, any single corner inside returns Partial at once.
        If SelectionArea.Width < 0 Then
          AlreadySelectedGraphicalContexts.Add(GraphicalContext)
          Return SelectionAreaResults.Partial
        End If
      End If
    Next
    ' Otherwise all four corners must lie inside; fewer gives None.
    If PointsInside = 4 Then
      AlreadySelectedGraphicalContexts.Add(GraphicalContext)
      Return SelectionAreaResults.Complete
    End If
    Return SelectionAreaResults.None
  End Function

  Public Overrides Function GetExportedObjects(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)

    AlreadyExportedObjects = MyBase.GetExportedObjects(GraphicalContext, AlreadyExportedObjects)

    ' Non-printable rectangles contribute nothing beyond what the base class exported.
    If Not Printable Then Return AlreadyExportedObjects

    ' Works on a clone so scaling and rotating leave the drawing path untouched.
    Dim Path = CType(DrawingPath.Clone, GraphicsPath)

    Dim Angle = GetContextAngle(GraphicalContext, False, False)
    Dim ContextPosition = GetContextPosition(GraphicalContext, False, 0)
    Dim CurrentScale As Single
    GetScaleFactors(GraphicalContext, 1, CurrentScale, True)
    ' Applies the context's scale, angle and position so the points match what is shown in that
    ' context.
    Dim scaledPath = GetScaledAndTranslatedPath(Path, CurrentScale, 1, Angle, ContextPosition, New Point)
    Dim pointList = VeltaNoGraphicalObject.GetPointListFromGraphicsPath(scaledPath)

    Dim NewExportedPolyLine As New VeltaNoExportedPolyLineObject(pointList, Me(1, Nothing).Color, Me(1, Nothing).Width, LineStyle, True, Fill, FillColor)

    ' Disposed once its points have been copied into the list.
    scaledPath.Dispose()
    AlreadyExportedObjects.Add(NewExportedPolyLine)
    Return AlreadyExportedObjects
  End Function

  Public Function GetRectanglePath() As System.Drawing.Drawing2D.GraphicsPath
    If DrawingPath IsNot Nothing Then
      Return DrawingPath
    Else
      Return Nothing
    End If
  End Function

#End Region

#Region "Members"

  ''' <summary>
  ''' Cleared whenever cached values are reset or a non-construction-point child is added or
  ''' removed.
  ''' </summary>
  Private _CashedPoint1 As VeltaNoConstructionPoint

  Private _CashedChamferedCornerRadiusPropertyDefinition As VeltaNoPropertyDefinition = Nothing
  Private _CashedChamferedCornerRadius As Integer

#End Region

End Class
