''' <summary>
''' Collects horizontal and vertical snap-axis lines and uses them to draw alignment guides and to
''' pull a mouse position onto the nearest line. AddAxisCoordinates files each axis under its
''' constant coordinate with a [min, max] span along it, so collinear axes merge into one entry.
''' DrawAlignedAxis and GetPointToAxis read the two dictionaries separately, X and Y independently.
''' Drawing works on a 10-unit grid, while snapping picks, per direction, the smallest offset under
''' 1000 units. Given a graphical context, both use the owned snap axes of its last element, shifted
''' by the drag delta.
''' </summary>
Public Class VeltaNoSnapAxisCollector

    ''' <summary>
    ''' Keyed by the X of each vertical axis (orientation X); the value holds the lowest and highest
    ''' Y seen on that line.
    ''' </summary>
    Private _VerticalAxis As New Generic.Dictionary(Of Integer, List(Of Integer))
    Private ReadOnly Property VerticalAxis As Generic.Dictionary(Of Integer, List(Of Integer))
        Get
            Return _VerticalAxis
        End Get
    End Property

    ''' <summary>
    ''' Keyed by the Y of each horizontal axis (orientation Y); the value holds the lowest and
    ''' highest X seen on that line.
    ''' </summary>
    Private _HorizontalAxis As New Generic.Dictionary(Of Integer, List(Of Integer))
    Private ReadOnly Property HorizontalAxis As Generic.Dictionary(Of Integer, List(Of Integer))
        Get
            Return _HorizontalAxis
        End Get
    End Property

    Private _AxisLists As New List(Of VeltaNoSnapAxis.AxisOrientations)
    Private ReadOnly Property AxisLists As List(Of VeltaNoSnapAxis.AxisOrientations)
        Get
            Return _AxisLists
        End Get
    End Property

    ''' <summary>
    ''' Counts distinct lines, not added axes: two vertical axes at the same X share one entry.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return _VerticalAxis.Count + _HorizontalAxis.Count
        End Get
    End Property

    ''' <summary>
    ''' Both endpoints pass through AddAxisPoint, so the span covers the whole segment. A second
    ''' axis on the same line only widens it.
    ''' </summary>
    Public Sub AddAxisCoordinates(ByVal SourceAxis As VeltaNoSnapAxis)

        AddAxisPoint(SourceAxis.AxisOrientation, SourceAxis.Point1)
        AddAxisPoint(SourceAxis.AxisOrientation, SourceAxis.Point2)

    End Sub

    Private Sub AddAxisPoint(ByVal AxisOrientation As VeltaNoSnapAxis.AxisOrientations, ByVal Location As Point)

        Dim CurrentList As List(Of Integer) = Nothing
        Dim VerticalAxisCoordinate As Integer
        ' Oblic and Undefined match no case, so such axes are not recorded.
        Select Case AxisOrientation
            Case VeltaNoSnapAxis.AxisOrientations.X
                ' connection point is on a vertical axis, so add the 'horizontal' coordinate 
                VerticalAxisCoordinate = Location.X
                If VerticalAxis.ContainsKey(VerticalAxisCoordinate) Then
                    CurrentList = VerticalAxis.Item(VerticalAxisCoordinate)
                Else
                    CurrentList = New List(Of Integer)
                    VerticalAxis.Add(VerticalAxisCoordinate, CurrentList)
                End If
                ApplyValues(Location.Y, CurrentList)
            Case VeltaNoSnapAxis.AxisOrientations.Y
                ' connection point is on an horizontal axis, so add the 'vertical' coordinate 
                VerticalAxisCoordinate = Location.Y
                If HorizontalAxis.ContainsKey(VerticalAxisCoordinate) Then
                    CurrentList = HorizontalAxis.Item(VerticalAxisCoordinate)
                Else
                    CurrentList = New List(Of Integer)
                    HorizontalAxis.Add(VerticalAxisCoordinate, CurrentList)
                End If
                ApplyValues(Location.X, CurrentList)

        End Select

    End Sub

    ''' <summary>
    ''' Index 0 holds the minimum and index 1 the maximum. For example, values 40 then 10 give [40,
    ''' 40] and then [10, 40].
    ''' </summary>
    Private Sub ApplyValues(ByVal SourceValue As Integer, ByRef MinMaxValues As List(Of Integer))

        If MinMaxValues.Count = 0 Then
            ' add default values(min and max = SourceValue)
            MinMaxValues.Add(SourceValue)
            MinMaxValues.Add(SourceValue)
        Else
            If SourceValue < MinMaxValues(0) Then MinMaxValues(0) = SourceValue
            If SourceValue > MinMaxValues(1) Then MinMaxValues(1) = SourceValue
        End If


    End Sub

    ''' <summary>
    ''' Collects all guide lines in one GraphicsPath in unscaled drawing coordinates, then scales
    ''' and offsets it once and draws it. StartFigure after each AddLine keeps the segments
    ''' separate, so the path never joins consecutive lines.
    ''' </summary>
    Public Sub DrawAlignedAxis(ByVal RootGraphicalElement As VeltaNoGraphicalElement, ByVal GraphicalDisplayGraphics As Graphics,
                            ByVal ZoomRatio As Single, ByVal DrawingAreaOffSet As Point, ByVal ReferencedPosition As Point,
                           ByVal GraphicalContext As VeltaNoDictionary, ByVal ScaledMouseDelta As Point, ByVal MarginOffSet As Point)

        Dim RoundedReferencedPosition As Point = GetRoundedPoint(ReferencedPosition)

        ' use dictionary keys to fast find axis to draw
        ' Draw vertical Axis(horizontal positions)
        Using GraphicsPathForAxis As New System.Drawing.Drawing2D.GraphicsPath

            ' Draw vertical Axis(horizontal positions)
            For Each VerticalAxisEntry As Generic.KeyValuePair(Of Integer, List(Of Integer)) In VerticalAxis

                ' The VerticalAxisCoordinate of the VerticalAxis is the key
                ' The List contains two integers : the bottom and top vertical coordinates of the vertical axis
                Dim VerticalAxisCoordinate As Integer = VerticalAxisEntry.Key
                Dim AxisBorderCoordinates As List(Of Integer) = VerticalAxisEntry.Value

                Dim Point1 As Point = GetRoundedPoint(VerticalAxisCoordinate, AxisBorderCoordinates(0))
                Dim Point2 As Point = GetRoundedPoint(VerticalAxisCoordinate, AxisBorderCoordinates(1))

                ' Both sides are multiples of 10, so a difference under 10 means the rounded X
                ' values are equal. The guide and a connector from the reference position to the
                ' axis start are then added.
                If Math.Abs(RoundedReferencedPosition.X - Point1.X) < 10 Then
                    GraphicsPathForAxis.AddLine(Point1, Point2)
                    GraphicsPathForAxis.StartFigure()
                    GraphicsPathForAxis.AddLine(RoundedReferencedPosition, Point1)
                    GraphicsPathForAxis.StartFigure()
                End If

                If GraphicalContext IsNot Nothing Then
                    ' With a single-entry context, the reference position itself becomes the
                    ' offset. The parameter stays reassigned for every later axis in both loops.
                    If GraphicalContext.Count = 1 Then
                        ScaledMouseDelta = ReferencedPosition
                    End If

                    Dim ParentGraphicalElement As VeltaNoGraphicalElement _
                    = TryCast(GraphicalContext.List.Item(GraphicalContext.Count - 1), VeltaNoGraphicalElement)

                    If ParentGraphicalElement IsNot Nothing Then
                        ' OwnedSnapAxis is requested again for every collected axis. Each owned
                        ' vertical axis is rounded, then shifted by ScaledMouseDelta. That shift
                        ' need not be a multiple of 10, so here the under-10 test is a real
                        ' tolerance. On a match, the collected axis, a connector and the owned
                        ' axis are all added.
                        For Each SnapAxis As VeltaNoSnapAxis In ParentGraphicalElement.OwnedSnapAxis(GraphicalContext)
                            If SnapAxis.AxisOrientation = VeltaNoSnapAxis.AxisOrientations.X Then
                                Dim SnapAxisPoint1 As Point = GetRoundedPoint(SnapAxis.Point1)
                                SnapAxisPoint1.Offset(ScaledMouseDelta)
                                Dim SnapAxisPoint2 As Point = GetRoundedPoint(SnapAxis.Point2)
                                SnapAxisPoint2.Offset(ScaledMouseDelta)

                                If Math.Abs(SnapAxisPoint1.X - Point1.X) < 10 Then
                                    GraphicsPathForAxis.AddLine(Point1, Point2)
                                    GraphicsPathForAxis.StartFigure()
                                    GraphicsPathForAxis.AddLine(Point1, SnapAxisPoint1)
                                    GraphicsPathForAxis.StartFigure()
                                    GraphicsPathForAxis.AddLine(SnapAxisPoint1, SnapAxisPoint2)
                                    GraphicsPathForAxis.StartFigure()
                                End If
                            End If
                        Next
                    End If
                End If

            Next

            ' Draw horizontal Axis(vertical positions)
            For Each HorizontalAxisEntry As Generic.KeyValuePair(Of Integer, List(Of Integer)) In HorizontalAxis

                ' The VerticalAxisCoordinate of the HorizontalAxis is the key
                ' The List contains two integers : the bottom and top horizontal coordinates of the horizontal axis
                Dim VerticalAxisCoordinate As Integer = HorizontalAxisEntry.Key
                Dim AxisBorderCoordinates As List(Of Integer) = HorizontalAxisEntry.Value

                Dim Point1 As Point = GetRoundedPoint(AxisBorderCoordinates(0), VerticalAxisCoordinate)
                Dim Point2 As Point = GetRoundedPoint(AxisBorderCoordinates(1), VerticalAxisCoordinate)

                ' Mirrors the vertical case on Y: the guide appears only when the rounded Y values
                ' are equal.
                If Math.Abs(RoundedReferencedPosition.Y - Point1.Y) < 10 Then
                    GraphicsPathForAxis.AddLine(Point1, Point2)
                    GraphicsPathForAxis.StartFigure()
                    GraphicsPathForAxis.AddLine(RoundedReferencedPosition, Point1)
                    GraphicsPathForAxis.StartFigure()
                End If

                If GraphicalContext IsNot Nothing Then
                    If GraphicalContext.Count = 1 Then
                        ScaledMouseDelta = ReferencedPosition
                    End If

                    Dim ParentGraphicalElement As VeltaNoGraphicalElement _
                    = TryCast(GraphicalContext.List.Item(GraphicalContext.Count - 1), VeltaNoGraphicalElement)

                    If ParentGraphicalElement IsNot Nothing Then
                        For Each SnapAxis As VeltaNoSnapAxis In ParentGraphicalElement.OwnedSnapAxis(GraphicalContext)
                            ' Same matching as for vertical axes, applied to owned horizontal axes
                            ' and their Y.
                            If SnapAxis.AxisOrientation = VeltaNoSnapAxis.AxisOrientations.Y Then
                                Dim SnapAxisPoint1 As Point = GetRoundedPoint(SnapAxis.Point1)
                                SnapAxisPoint1.Offset(ScaledMouseDelta)
                                Dim SnapAxisPoint2 As Point = GetRoundedPoint(SnapAxis.Point2)
                                SnapAxisPoint2.Offset(ScaledMouseDelta)

                                If Math.Abs(SnapAxisPoint1.Y - Point1.Y) < 10 Then
                                    GraphicsPathForAxis.AddLine(Point1, Point2)
                                    GraphicsPathForAxis.StartFigure()
                                    GraphicsPathForAxis.AddLine(Point1, SnapAxisPoint1)
                                    GraphicsPathForAxis.StartFigure()
                                    GraphicsPathForAxis.AddLine(SnapAxisPoint1, SnapAxisPoint2)
                                    GraphicsPathForAxis.StartFigure()
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            ' draw paths
            If GraphicsPathForAxis.PointCount > 0 Then
                GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.Default

                ' Dividing by the zoom brings the display offset into unscaled units before the
                ' root element scales the path. Assigning the Single quotient to Integer rounds
                ' it: an offset of 150 at zoom 2 gives 75.
                Dim DrawOffsetX As Integer = DrawingAreaOffSet.X / ZoomRatio
                Dim DrawOffsetY As Integer = DrawingAreaOffSet.Y / ZoomRatio
                Dim DisplayingOffset As New Point(DrawOffsetX, DrawOffsetY)
                Dim TranslatedPath As Drawing2D.GraphicsPath _
                    = RootGraphicalElement.GetScaledAndTranslatedPath(GraphicsPathForAxis, ZoomRatio, ZoomRatio, 0, Nothing, DisplayingOffset)
                TranslatedPath = RootGraphicalElement.GetPathOffSetted(TranslatedPath, ZoomRatio, MarginOffSet)

                ' Every guide uses the border-type pen, whatever the AxisType of the axes
                ' involved.
                GraphicalDisplayGraphics.DrawPath(VeltaNoSnapAxis.LinePenForBorderType, TranslatedPath)

            End If

        End Using

    End Sub

    Private Function GetRoundedPoint(ByVal SourcePoint As Point) As Point
        Return GetRoundedPoint(SourcePoint.X, SourcePoint.Y)
    End Function

    ''' <summary>
    ''' SourceX / 10 is a Double, and CType to Integer rounds it to nearest with ties to even. So 14
    ''' gives 10, 16 gives 20, 25 gives 20 and 35 gives 40.
    ''' </summary>
    Private Function GetRoundedPoint(ByVal SourceX As Integer, ByVal SourceY As Integer) As Point
        GetRoundedPoint = _
            New Point(CType(SourceX / 10, Integer) * 10,
                      CType(SourceY / 10, Integer) * 10)
    End Function

    ''' <summary>
    ''' Returns True and moves ReturnPoint when some axis lies within 1000 units. X and Y snap
    ''' independently, so one may snap while the other keeps the mouse value. With the session
    ''' option off, ReturnPoint is the mouse position and the result is False. An exception ends the
    ''' work, keeping whatever ReturnPoint and the result held at that moment.
    ''' </summary>
    Public Function GetPointToAxis(ByVal ScaledMousePosition As Point, ByVal GraphicalContext As VeltaNoDictionary,
                                   ByVal MousePositionBeforeClickAndDrag As Point, ByRef ReturnPoint As Point) As Boolean

        GetPointToAxis = False
        Try

            If VeltaNoGlobalStuff.Session.ExtensionAxisSnap = False Then
                ReturnPoint = ScaledMousePosition
                Exit Function
            End If

            Dim ParentGraphicalElement As VeltaNoGraphicalElement = Nothing
            Dim ScaledMouseDelta As Point
            Dim SnapAxisList As List(Of VeltaNoSnapAxis) = Nothing
            If GraphicalContext IsNot Nothing Then
                ParentGraphicalElement _
                    = TryCast(GraphicalContext.List.Item(GraphicalContext.Count - 1), VeltaNoGraphicalElement)

                ' Drag delta since the mouse-down position; owned snap axes are moved by it to
                ' where they now are.
                ScaledMouseDelta _
                    = New Point(ScaledMousePosition.X - MousePositionBeforeClickAndDrag.X,
                                ScaledMousePosition.Y - MousePositionBeforeClickAndDrag.Y)

                If ParentGraphicalElement IsNot Nothing Then
                    SnapAxisList = ParentGraphicalElement.OwnedSnapAxis(GraphicalContext)
                End If

            End If

            ' Positions here are not rounded to the 10-unit grid that DrawAlignedAxis uses.
            ReturnPoint = New Point(ScaledMousePosition.X, ScaledMousePosition.Y)
            Dim OffsetXToApply As Integer = 0
            Dim OffsetSnapFoundX As Boolean = False
            ' capturing vertical axis
            For Each VerticalAxisEntry As Generic.KeyValuePair(Of Integer, List(Of Integer)) In VerticalAxis

                Dim VerticalAxisCoordinate As Integer = VerticalAxisEntry.Key

                ' Without an element, the mouse X itself snaps. For example, axes at 100 and 180
                ' with mouse X 170 give offsets 70 and -10. The -10 is kept, and X becomes 170 -
                ' (-10) = 180.
                If ParentGraphicalElement Is Nothing Then
                    Dim OffsetX As Integer = ScaledMousePosition.X - VerticalAxisCoordinate

                    If Math.Abs(OffsetX) < 1000 Then
                        OffsetXToApply = GetDeltaWithSnap(OffsetX, OffsetXToApply, OffsetSnapFoundX, VerticalAxisCoordinate, ScaledMousePosition.X)
                        OffsetSnapFoundX = True
                    End If

                Else
                    ' context(parentGraphicaElement) not nothing
                    ' then if mouse move contains snapsAxis, then use specific offset
                    ' if no snap axis found, then ignore specifik offSet
                    For Each SnapAxis As VeltaNoSnapAxis In SnapAxisList
                        If SnapAxis.AxisOrientation = VeltaNoSnapAxis.AxisOrientations.X Then
                            Dim SnapAxisPoint1 As Point = SnapAxis.Point1
                            SnapAxisPoint1.Offset(ScaledMouseDelta)
                            Dim MouseDeltaXToSnapPoint1 As Integer = SnapAxisPoint1.X - VerticalAxisCoordinate
                            If Math.Abs(MouseDeltaXToSnapPoint1) < 1000 Then
                                OffsetXToApply = GetDeltaWithSnap(MouseDeltaXToSnapPoint1, OffsetXToApply, OffsetSnapFoundX, VerticalAxisCoordinate, SnapAxisPoint1.X)
                                OffsetSnapFoundX = True
                            End If
                        End If
                    Next
                End If
            Next
            If OffsetSnapFoundX Then
                GetPointToAxis = True
                ReturnPoint.X = ReturnPoint.X - OffsetXToApply
            End If

            Dim OffsetYToApply As Integer = 0
            Dim OffsetSnapFoundY As Boolean = False
            ' capturing horizontal axis
            For Each HorizontalAxisEntry As Generic.KeyValuePair(Of Integer, List(Of Integer)) In HorizontalAxis

                Dim VerticalAxisCoordinate As Integer = HorizontalAxisEntry.Key

                If ParentGraphicalElement Is Nothing Then
                    Dim OffsetY As Integer = ScaledMousePosition.Y - VerticalAxisCoordinate

                    If Math.Abs(OffsetY) < 1000 Then
                        OffsetYToApply = GetDeltaWithSnap(OffsetY, OffsetYToApply, OffsetSnapFoundY, VerticalAxisCoordinate, ScaledMousePosition.Y)
                        OffsetSnapFoundY = True
                    End If
                Else
                    ' context(parentGraphicaElement) not nothing
                    ' then if mouse move contains snapsAxis, then use specific offset
                    ' if no snap axis found, then ignore specifik offSet
                    For Each SnapAxis As VeltaNoSnapAxis In SnapAxisList
                        If SnapAxis.AxisOrientation = VeltaNoSnapAxis.AxisOrientations.Y Then
                            Dim SnapAxisPoint1 As Point = SnapAxis.Point1
                            SnapAxisPoint1.Offset(ScaledMouseDelta)
                            Dim MouseDeltaYToSnapPoint1 As Integer = SnapAxisPoint1.Y - VerticalAxisCoordinate
                            If Math.Abs(MouseDeltaYToSnapPoint1) < 1000 Then
                                OffsetYToApply = GetDeltaWithSnap(MouseDeltaYToSnapPoint1, OffsetYToApply, OffsetSnapFoundY, VerticalAxisCoordinate, SnapAxisPoint1.Y)
                                OffsetSnapFoundY = True
                            End If
                        End If
                    Next
                End If

            Next
            If OffsetSnapFoundY Then
                GetPointToAxis = True
                ReturnPoint.Y = ReturnPoint.Y - OffsetYToApply
            End If

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Keeps the candidate with the smallest absolute value. The first candidate is taken as is,
    ''' and later ones replace it only when strictly smaller. Ties therefore keep the axis met first
    ''' in dictionary order.
    ''' </summary>
    Private Function GetDeltaWithSnap(ByVal TmpDelta As Integer, ByVal CurrentDelta As Integer,
                                      ByVal SnapWasFound As Boolean, ByVal SnapAxisValue As Integer, ByVal SourceValue As Integer) As Integer

        GetDeltaWithSnap = CurrentDelta
        If SnapWasFound = False Then
            GetDeltaWithSnap = TmpDelta
        Else
            If Math.Abs(TmpDelta) < Math.Abs(GetDeltaWithSnap) Then
                GetDeltaWithSnap = TmpDelta
            End If
        End If

    End Function

End Class
