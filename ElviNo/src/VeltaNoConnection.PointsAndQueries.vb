' Geometry, editing and query behaviour for a straight connection with a start point (Position)
' and an end point (Point1) whose stored position is relative to that start. Most geometric tests
' take absolute coordinates in a root element's frame, make them relative to the connection's
' start, and then test them against the padded box from GetDisplayedArea and the outline of
' ConnectionPath(1). Split and TryMergeWith rewrite the ends of existing connections. Both then
' re-link the oriented connections that were attached to the old points, matching them by point
' index. EvaluateQuery sends named query strings to the private helpers near the end of the class
' and passes unknown names to the base class.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Math
Imports System.Runtime.InteropServices

Partial Public Class VeltaNoConnection
    Inherits VeltaNoGraphicalBlock
    Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier

    ''' <summary>
    ''' Builds two separate line figures next to the connection. They start at (300,300) and
    ''' (300,-300) after rotation by the connection's orientation. Each ends at Point1's stored
    ''' position plus its rotated start, shifted by -300 in X. StartFigure between them stops the
    ''' two lines from being joined.
    ''' </summary>
    Private Function GetSleevingPath() As GraphicsPath
        Dim SleevingPath As New GraphicsPath
        Dim rotation As Single = Me.Orientation(Me.Position, Nothing)
        Dim Multiplier As Integer = 300
        Dim SleevePoint1 As New Point
        SleevePoint1.X += Multiplier
        SleevePoint1.Y += Multiplier
        SleevePoint1 = RotatePoint(SleevePoint1, rotation)
        Dim SleevePoint2 = New Point
        SleevePoint2.Offset(Me.Point1.StoredPosition)
        SleevePoint2.X -= Multiplier
        SleevePoint2.Offset(SleevePoint1)
        SleevingPath.AddLine(SleevePoint1, SleevePoint2)
        SleevingPath.StartFigure()
        ' Flipping the multiplier makes the second offset (300,-300): X -= -300 gives +300 and Y
        ' += -300 gives -300. This mirrors the first offset before rotation.
        Multiplier = -300
        Dim SleevePoint3 As New Point
        SleevePoint3.X -= Multiplier
        SleevePoint3.Y += Multiplier
        SleevePoint3 = RotatePoint(SleevePoint3, rotation)
        Dim SleevePoint4 = New Point
        SleevePoint4.Offset(Me.Point1.StoredPosition)
        SleevePoint4.X += Multiplier
        SleevePoint4.Offset(SleevePoint3)
        SleevingPath.AddLine(SleevePoint3, SleevePoint4)
        Return SleevingPath
    End Function

    ''' <summary>
    ''' When there are no construction points yet, the first point is created at the new position,
    ''' and the constructor receives Not MustRefresh. Otherwise only the start point's stored X and
    ''' Y are overwritten, so Point1, which is stored relative to the start, moves with it.
    ''' </summary>
    Public Overrides Sub SetPosition(ByVal NewPosition As System.Drawing.Point, Optional ByVal MustRefresh As Boolean = True)
        If Me.ConstructionPoints.Count = 0 Then
            Dim NewConstructionPoint = New VeltaNoConnectionPoint(Me, NewPosition.X, NewPosition.Y, True, False, Not MustRefresh, True)
        Else
            Me.Position.RelativeX(1, False) = NewPosition.X
            Me.Position.RelativeY(1, False) = NewPosition.Y
        End If
    End Sub

    ''' <summary>
    ''' Takes an absolute position in RootGraphicalElement's frame and stores Point1 as its offset
    ''' from the connection's absolute start. For example, a start at (100,50) and a target of
    ''' (160,50) store (60,0). The children-changed event is raised so listeners see the new
    ''' geometry.
    ''' </summary>
    Public Sub SetPoint1Position(ByVal RootGraphicalElement As VeltaNoGraphicalElement, ByVal NewPosition As System.Drawing.Point)
        Point1.RelativeX(1, False) = NewPosition.X - Me(RootGraphicalElement, False, False, 0).X
        Point1.RelativeY(1, False) = NewPosition.Y - Me(RootGraphicalElement, False, False, 0).Y
        Me.RaiseEvent_ObjectChildrenChanged()
    End Sub

#Region "SelectionArea"
    ''' <summary>
    ''' The sign of the rectangle width picks the mode. A negative width reports Partial as soon as
    ''' the bounds of the connection's selection path touch the normalised rectangle. A non-negative
    ''' width reports Complete only when exactly two construction points lie inside. Matching
    ''' contexts are added to AlreadySelectedGraphicalContexts, which is created when Nothing so the
    ''' caller gets it back ByRef.
    ''' </summary>
    Public Overrides Function SelectionAreaHitTest(ByVal GraphicalContext As VeltaNoDictionary, ByVal SelectionArea As System.Drawing.Rectangle, ByVal ShowEmptyAttributeNames As Boolean, Optional ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList = Nothing) As VeltaNoGraphicalObject.SelectionAreaResults
        ' The first entry of the graphical context is the root for every absolute conversion
        ' below.
        Dim RootGraphicalElement As VeltaNoGraphicalElement = GraphicalContext.List(0)
        If AlreadySelectedGraphicalContexts Is Nothing Then AlreadySelectedGraphicalContexts = New VeltaNoDictionaryList

        Select Case SelectionArea.Width < 0
            Case True
                ' The test uses the axis-aligned bounds of the path, so a diagonal connection can
                ' match a rectangle that touches only the empty corner of those bounds.
                Dim NormalizedConnectionLine = GetRectangleFromRectangleF(Me.SelectionArea(RootGraphicalElement).GetBounds())
                If NormalizedConnectionLine.IntersectsWith(GetNormalisedRectangle(SelectionArea)) Then
                    AlreadySelectedGraphicalContexts.Add(GraphicalContext)
                    Return SelectionAreaResults.Partial
                End If
            Case Else
                Dim PointsInSelection As Integer
                For Each ConstructionPoint As VeltaNoConstructionPoint In Me.ConstructionPoints.List
                    If Me.IsPointWithinSelectionArea(ConstructionPoint(RootGraphicalElement, False, True, 0), SelectionArea) Then
                        PointsInSelection += 1
                    End If
                Next
                ' Both ends must be inside. With only one end inside, the code falls through to
                ' None.
                If PointsInSelection = 2 Then
                    AlreadySelectedGraphicalContexts.Add(GraphicalContext)
                    Return SelectionAreaResults.Complete
                End If
        End Select
        Return SelectionAreaResults.None
    End Function
#End Region

    ''' <summary>
    ''' Callers pass a running list through each graphical object, and a connection adds only itself
    ''' to it.
    ''' </summary>
    Public Overrides Function ListAllConnections(Optional ByVal CurrentList As List(Of VeltaNoConnection) = Nothing) As List(Of VeltaNoConnection)
        If CurrentList Is Nothing Then CurrentList = New List(Of VeltaNoConnection)
        CurrentList.Add(Me)
        Return CurrentList
    End Function

    ''' <summary>
    ''' Adds every connection point of this connection to the caller's running list, creating the
    ''' list on the first call.
    ''' </summary>
    Public Overrides Function ListAllConnectionPoints(Optional ByVal CurrentList As List(Of VeltaNoConnectionPoint) = Nothing) As List(Of VeltaNoConnectionPoint)
        If CurrentList Is Nothing Then CurrentList = New List(Of VeltaNoConnectionPoint)
        For Each ConnectionPoint As VeltaNoConnectionPoint In ConnectionPoints.List
            CurrentList.Add(ConnectionPoint)
        Next
        Return CurrentList
    End Function

    ''' <summary>
    ''' Cuts the connection at SplitPoint into two pieces on the same line. This connection becomes
    ''' the first piece, and a clone made by the parent becomes the second. Both pieces are added to
    ''' the ByRef lists and the position index. Oriented connections on the original points are
    ''' re-linked to the clone's points that have the same index. An empty result comes back when
    ''' SplitPoint is at either end or Overlaps rejects it.
    ''' </summary>
    Public Function Split(ByVal RootGraphicalObject As VeltaNoGraphicalObject, ByVal SplitPoint As VeltaNoConnectionPoint, ByRef ConnectionList As List(Of VeltaNoConnection), ByRef ConnectionPointList As List(Of VeltaNoConnectionPoint), ByRef ConnectionPointPositions As VeltaNoConnectionPointsByPositions) As VeltaNoConnectionSplitResult
        Dim Results As New VeltaNoConnectionSplitResult
        Dim AbsolutePoint = SplitPoint(RootGraphicalObject, False, True, 0)
        Dim AbsolutePosition1 = Me(RootGraphicalObject, False, True, 0)
        Dim AbsolutePoint1 = Me.Point1(RootGraphicalObject, False, True, 0)
        ' Splitting at an existing end would leave a zero-length piece, so that case returns the
        ' empty result.
        If SplitPoint.RoundDisplayedPosition(RootGraphicalObject, True).Equals(Me.Position.RoundDisplayedPosition(RootGraphicalObject, True)) Or SplitPoint.RoundDisplayedPosition(RootGraphicalObject, True).Equals(Me.Point1.RoundDisplayedPosition(RootGraphicalObject, True)) Then
            Return Results
        End If

        ' Example with the parent at the origin: start (0,0), end (100,0) and split (40,0). The
        ' first piece keeps start (0,0) with relative end (40,0). The second gets start (40,0)
        ' with relative end (60,0).
        Dim FirstConnectionRelativePoint1 = Me.Position.StoredPosition
        Dim FirstConnectionVirtualRelativePoint2 = New Point(AbsolutePoint.X - AbsolutePosition1.X, AbsolutePoint.Y - AbsolutePosition1.Y)
        ' The second piece's start is relative to the parent element, because SetPosition writes
        ' stored coordinates. Point1, by contrast, is relative to the piece's own start.
        Dim SecondConnectionVirtualRelativePoint1 = New Point(AbsolutePoint.X - Me.ParentGraphicalElement(RootGraphicalObject, False, True, 0).X, AbsolutePoint.Y - Me.ParentGraphicalElement(RootGraphicalObject, False, True, 0).Y)
        Dim SecondConnectionVirtualRelativePoint2 = New Point(AbsolutePoint1.X - AbsolutePoint.X, AbsolutePoint1.Y - AbsolutePoint.Y)

        If Me.Overlaps(AbsolutePoint, RootGraphicalObject) Then
            Dim MostFirstConnection As VeltaNoConnection = Nothing
            Dim SecondConnection As VeltaNoConnection = Nothing

            MostFirstConnection = Me
            ' Captured before cloning so the clone's points can later be tied to the same oriented
            ' connections. The stored value is each point's index within its top-level parent.
            Dim FirstConnectionTargetedNetBranches = New VeltaNoDictionary
            For Each ConnectionPoint As VeltaNoConnectionPoint In Me.ConnectionPoints.List
                If ConnectionPoint.OrientedConnection IsNot Nothing Then
                    FirstConnectionTargetedNetBranches.Add(ConnectionPoint.OrientedConnection, ConnectionPoint.Index(ConnectionPoint.TopLevelParentGraphicalObject))
                End If
            Next
            SecondConnection = MostFirstConnection.ParentGraphicalObject.CloneConnection(Me)
            If MostFirstConnection Is Nothing Or SecondConnection Is Nothing Then
                Return Results
            End If
            ' The original keeps its start, and its end is pulled back to the split point. The
            ' clone's start and end are then set outright, whatever CloneConnection gave it.
            MostFirstConnection.SetPosition(FirstConnectionRelativePoint1, False)
            MostFirstConnection.Point1.StoredPosition = FirstConnectionVirtualRelativePoint2
            SecondConnection.SetPosition(SecondConnectionVirtualRelativePoint1, False)
            SecondConnection.Point1.StoredPosition = SecondConnectionVirtualRelativePoint2

            ' The clone is detached from any equipotential before both pieces are reported.
            SecondConnection.AssociatedEquipotential = Nothing
            Results.ResultList.Add(MostFirstConnection)
            Results.ResultList.Add(SecondConnection)
            ConnectionList.AddRange(Results.ResultList)
            Dim MostFirstConnectionPoint As VeltaNoConnectionPoint = MostFirstConnection.Position
            Dim MostFirstConnectionVirtualPoint2 As VeltaNoConnectionPoint = MostFirstConnection.Point1
            Dim CloneConnectionRelativePoint1 As VeltaNoConnectionPoint = SecondConnection.Position
            Dim SecondConnectionVirtualPoint2 As VeltaNoConnectionPoint = SecondConnection.Point1
            ConnectionPointList.Add(MostFirstConnectionPoint)
            ConnectionPointList.Add(MostFirstConnectionVirtualPoint2)
            ConnectionPointList.Add(CloneConnectionRelativePoint1)
            ConnectionPointList.Add(SecondConnectionVirtualPoint2)
            ' Both pieces are entered in the position index so later lookups by position find the
            ' new ends.
            ConnectionPointPositions.AddFromConnection(MostFirstConnection, RootGraphicalObject)
            ConnectionPointPositions.AddFromConnection(SecondConnection, RootGraphicalObject)
            'Associate net branches
            For Each NewConnectionPoint As VeltaNoConnectionPoint In SecondConnection.ConnectionPoints.List
                ' Looks up the captured dictionary by the clone point's index. Anything that is
                ' not a VeltaNoOrientedConnection becomes Nothing through TryCast and is skipped.
                Dim NewOrientedConnection = TryCast(FirstConnectionTargetedNetBranches(NewConnectionPoint.Index(NewConnectionPoint.TopLevelParentGraphicalObject), -1), VeltaNoOrientedConnection)
                If NewOrientedConnection IsNot Nothing Then NewOrientedConnection.LinkWith(NewConnectionPoint, "", Nothing, True)
            Next
        End If
        Return Results
    End Function

    ''' <summary>
    ''' Compares ends by rounded displayed position, so two connections match when they cover the
    ''' same segment in either direction.
    ''' </summary>
    Public Function Equals(ByVal RootGraphicalElement As VeltaNoGraphicalElement, ByVal InputConnection As VeltaNoConnection) As Boolean
        If InputConnection.Position.RoundDisplayedPosition(RootGraphicalElement, True).Equals(Me.Position.RoundDisplayedPosition(RootGraphicalElement, True)) And InputConnection.Point1.RoundDisplayedPosition(RootGraphicalElement, True).Equals(Me.Point1.RoundDisplayedPosition(RootGraphicalElement, True)) Then Return True
        If InputConnection.Position.RoundDisplayedPosition(RootGraphicalElement, True).Equals(Me.Point1.RoundDisplayedPosition(RootGraphicalElement, True)) And InputConnection.Point1.RoundDisplayedPosition(RootGraphicalElement, True).Equals(Me.Position.RoundDisplayedPosition(RootGraphicalElement, True)) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Joins two connections that lie on the same line and share an end into one connection
    ''' spanning both far ends. The connection deeper in the object tree survives and the other is
    ''' deleted. Oriented connections from the deleted one are re-linked to the survivor by point
    ''' index. Returns False when the directions differ, no end is shared, or any exception is
    ''' thrown.
    ''' </summary>
    Public Function TryMergeWith(ByVal RootGraphicalElement As VeltaNoGraphicalElement, ByVal InputConnection As VeltaNoConnection) As Boolean
        Try
            Dim FirstMatch As Boolean = False
            Dim AbsolutePosition1 = InputConnection(RootGraphicalElement, False, True, 0)
            Dim AbsolutePoint1 = InputConnection.Point1(RootGraphicalElement, False, True, 0)
            Dim AbsolutePosition2 = Me(RootGraphicalElement, False, True, 0)
            Dim AbsolutePoint2 = Me.Point1(RootGraphicalElement, False, True, 0)
            ' The reference point is 1000 units right of the start, so each angle is measured from
            ' the horizontal. Angles are compared exactly, with no tolerance. A 180 difference
            ' accepts a connection drawn in the opposite direction.
            Dim NewReferencePoint = New System.Drawing.Point(InputConnection.Position.RoundDisplayedPosition(RootGraphicalElement, True).X + 1000, InputConnection.Position.RoundDisplayedPosition(RootGraphicalElement, True).Y)
            Dim angle1 = GetAngleBetweenLines(NewReferencePoint, InputConnection.Position.RoundDisplayedPosition(RootGraphicalElement, True), InputConnection.Point1.RoundDisplayedPosition(RootGraphicalElement, True), False)
            Dim NewReferencePoint2 = New System.Drawing.Point(Me.Position.RoundDisplayedPosition(RootGraphicalElement, True).X + 1000, Me.Position.RoundDisplayedPosition(RootGraphicalElement, True).Y)
            Dim angle2 = GetAngleBetweenLines(NewReferencePoint2, Me.Position.RoundDisplayedPosition(RootGraphicalElement, True), Me.Point1.RoundDisplayedPosition(RootGraphicalElement, True), False)
            If Not ((angle1 = angle2) Or (angle1 - 180 = angle2) Or (angle1 = angle2 - 180)) Then Return False
            Dim AbsolutePoint As New Point
            Dim OppositeAbsolutePoint As New Point
            ' Select Case True takes the first matching pair and keeps the two ends that are not
            ' shared. Example: this connection (0,0)-(50,0) and the input (50,0)-(120,0) hit the
            ' third case, giving start (0,0) and end (120,0).
            Select Case True
                Case Me.Position.RoundDisplayedPosition(RootGraphicalElement, True).Equals(InputConnection.Position.RoundDisplayedPosition(RootGraphicalElement, True))
                    FirstMatch = True
                    AbsolutePoint = AbsolutePoint2
                    OppositeAbsolutePoint = AbsolutePoint1
                Case Me.Position.RoundDisplayedPosition(RootGraphicalElement, True).Equals(InputConnection.Point1.RoundDisplayedPosition(RootGraphicalElement, True))
                    FirstMatch = True
                    AbsolutePoint = AbsolutePosition1
                    OppositeAbsolutePoint = AbsolutePoint2
                Case Me.Point1.RoundDisplayedPosition(RootGraphicalElement, True).Equals(InputConnection.Position.RoundDisplayedPosition(RootGraphicalElement, True))
                    FirstMatch = True
                    AbsolutePoint = AbsolutePosition2
                    OppositeAbsolutePoint = AbsolutePoint1
                Case Me.Point1.RoundDisplayedPosition(RootGraphicalElement, True).Equals(InputConnection.Point1.RoundDisplayedPosition(RootGraphicalElement, True))
                    FirstMatch = True
                    AbsolutePoint = AbsolutePosition2
                    OppositeAbsolutePoint = AbsolutePosition1
            End Select
            If FirstMatch Then
                Dim RemainingGraphicalObject = Me.ParentGraphicalObject
                Dim MostFirstConnection As VeltaNoConnection = Nothing
                Dim MostSecondConnection As VeltaNoConnection = Nothing
                ' The connection with the longer graphical objects path is kept, with ties going
                ' to this connection; the other one is deleted.
                If Me.GraphicalObjectsPath(Nothing).Count >= InputConnection.GraphicalObjectsPath(Nothing).Count Then
                    MostFirstConnection = Me
                    MostSecondConnection = InputConnection
                Else
                    MostFirstConnection = InputConnection
                    MostSecondConnection = Me
                End If
                ' Only the oriented connections are collected, as keys. Their own Index is
                ' compared with the survivor's points after the deletion.
                Dim CorrespondingConnectionPoints As New VeltaNoDictionary
                For Each ConnectionPoint As VeltaNoConnectionPoint In MostSecondConnection.ConnectionPoints.List
                    If ConnectionPoint.OrientedConnection IsNot Nothing Then
                        CorrespondingConnectionPoints.Add(ConnectionPoint.OrientedConnection, "")
                    End If
                Next
                MostSecondConnection.DeleteObject(False, True, False, False)

                RemainingGraphicalObject = MostFirstConnection.ParentGraphicalObject
                ' SetPosition takes stored coordinates, so the absolute start is reduced by each
                ' ancestor's stored position up to, but not including, the top-level parent.
                ' Example: a parent at (20,0) turns (0,0) into (-20,0).
                While RemainingGraphicalObject IsNot Nothing AndAlso RemainingGraphicalObject IsNot MostFirstConnection.TopLevelParentGraphicalObject
                    Dim GraphicalObjectOffset = New Point(0 - RemainingGraphicalObject.Position.StoredPosition.X, 0 - RemainingGraphicalObject.Position.StoredPosition.Y)
                    AbsolutePoint.Offset(GraphicalObjectOffset)
                    RemainingGraphicalObject = RemainingGraphicalObject.ParentGraphicalObject
                End While
                MostFirstConnection.SetPosition(AbsolutePoint, True)
                ' SetPoint1Position converts absolute coordinates itself, so the opposite end is
                ' passed unchanged.
                MostFirstConnection.SetPoint1Position(RootGraphicalElement, OppositeAbsolutePoint)
                For Each CorrespondingConnectionPoint As VeltaNoOrientedConnection In CorrespondingConnectionPoints.List
                    For Each Connectionpoint As VeltaNoConnectionPoint In MostFirstConnection.ConnectionPoints.List
                        ' Indices on both sides are measured against this connection's top-level
                        ' parent.
                        If CorrespondingConnectionPoint.Index(Me.TopLevelParentGraphicalObject) = Connectionpoint.Index(Me.TopLevelParentGraphicalObject) Then CorrespondingConnectionPoint.LinkWith(Connectionpoint, "", Nothing, True)
                    Next
                Next
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the end opposite SourceConnectionPoint, matched by reference identity. A point that
    ''' belongs to neither end gives Nothing.
    ''' </summary>
    Public Function GetOtherConnectionPoint(ByVal SourceConnectionPoint As VeltaNoConnectionPoint) As VeltaNoConnectionPoint
        Dim OtherConnectionPoint As VeltaNoConnectionPoint = Nothing
        Select Case True
            Case SourceConnectionPoint Is Me.Position
                OtherConnectionPoint = Me.Point1
            Case SourceConnectionPoint Is Me.Point1
                OtherConnectionPoint = Me.Position
        End Select
        Return OtherConnectionPoint
    End Function

    ''' <summary>
    ''' Orientations count as shared when they are equal or exactly 180 apart in either order, with
    ''' no tolerance. A connection and its reverse therefore share orientation.
    ''' </summary>
    Public Function ShareOrientationWith(ByVal RootGraphicalElement As VeltaNoGraphicalElement, ByVal Connection As VeltaNoConnection) As Boolean
        Select Case True
            Case Me.Orientation(RootGraphicalElement, Nothing) = Connection.Orientation(RootGraphicalElement, Nothing)
                Return True
            Case Me.Orientation(RootGraphicalElement, Nothing) = Connection.Orientation(RootGraphicalElement, Nothing) + 180
                Return True
            Case Me.Orientation(RootGraphicalElement, Nothing) + 180 = Connection.Orientation(RootGraphicalElement, Nothing)
                Return True
            Case Else
                Return False
        End Select
    End Function

#Region "points interation"

    ''' <summary>
    ''' Tells whether a foreign connection point lies on this connection. Nothing, invalid points
    ''' and this connection's own points return False. With IncludeExtremities, a point at either
    ''' end matches by rounded position. Otherwise the point is made relative to this connection's
    ''' start and passed to PointOverlaps.
    ''' </summary>
    Public Function ConnectionPointOverlaps(ByVal RootGraphicalElement As VeltaNoGraphicalElement, ByVal ConnectionPoint As VeltaNoConnectionPoint, Optional ByVal IncludeExtremities As Boolean = True) As Boolean
        If ConnectionPoint Is Nothing Then Return False
        If ConnectionPoint.IsValid(False, False) = False Or ConnectionPoint.Parent(False) Is Me Then Return False
        If IncludeExtremities Then
            If ConnectionPoint.RoundDisplayedPosition(RootGraphicalElement, True).Equals(Me.Position.RoundDisplayedPosition(RootGraphicalElement, True)) Or ConnectionPoint.RoundDisplayedPosition(RootGraphicalElement, True).Equals(Me.Point1.RoundDisplayedPosition(RootGraphicalElement, True)) Then
                Return True
            End If
        End If
        Dim AbsolutePoint = ConnectionPoint(RootGraphicalElement, False, True, 0)
        Dim AbsolutePosition1 = Me(RootGraphicalElement, False, True, 0)
        Dim AbsolutePoint1 = Me.Point1(RootGraphicalElement, False, True, 0)
        Dim RelativeSourcePoint = New Point(AbsolutePoint.X - AbsolutePosition1.X, AbsolutePoint.Y - AbsolutePosition1.Y)
        Return Me.PointOverlaps(RootGraphicalElement, RelativeSourcePoint)
    End Function

    ''' <summary>
    ''' Expects a point relative to the connection's start. The padded box rejects far points before
    ''' the outline test against ConnectionPath(1) with a one-unit pen.
    ''' </summary>
    Private Function PointOverlaps(ByVal RootGraphicalElement As VeltaNoGraphicalElement, ByVal RelativeSourcePoint As Point) As Boolean
        Dim AbsolutePosition = Me(RootGraphicalElement, False, True, 0)
        If Not DisplayedArea.Contains(RelativeSourcePoint) Then Return False
        Using ConnectionPen As New Pen(Color.Black, 1)
            If Not ConnectionPath(1).IsOutlineVisible(RelativeSourcePoint, ConnectionPen) Then Return False
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Position is tested first, so if both ends lie on the other connection, Position is returned.
    ''' </summary>
    Public Function GetOverlappingConnectionPoint(ByVal RootGraphicalElement As VeltaNoGraphicalElement, ByVal Connection As VeltaNoConnection) As VeltaNoConnectionPoint
        Select Case True
            Case Connection.ConnectionPointOverlaps(RootGraphicalElement, Me.Position, True)
                Return Me.Position
            Case Connection.ConnectionPointOverlaps(RootGraphicalElement, Me.Point1, True)
                Return Me.Point1
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' The root is ignored because the area is relative to the connection's own start.
    ''' </summary>
    Protected Overrides Function GetDisplayedArea(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As Rectangle
        Return GetDisplayedArea()
    End Function

    ''' <summary>
    ''' Spans the start, taken as the origin, and Point1's relative position, padded by 10 on every
    ''' side. Example: Point1 at (-30,40) gives Left -30, Right 0, Top 0, Bottom 40. The result is X
    ''' -40, Y -10, width 50, height 60.
    ''' </summary>
    Protected Overrides Function GetDisplayedArea() As Rectangle
        Dim Left As Integer
        Dim Right As Integer
        Dim Top As Integer
        Dim Bottom As Integer
        Select Case True
            Case Me.Point1.StoredPosition.X > 0
                Left = 0
                Right = Me.Point1.StoredPosition.X
            Case Else
                Left = Me.Point1.StoredPosition.X
                Right = 0
        End Select
        Select Case True
            Case Me.Point1.StoredPosition.Y > 0
                Top = 0
                Bottom = Me.Point1.StoredPosition.Y
            Case Else
                Top = Me.Point1.StoredPosition.Y
                Bottom = 0
        End Select
        Dim ReturnedRectangle As New Rectangle
        ReturnedRectangle.X = Left
        ReturnedRectangle.Y = Top
        ReturnedRectangle.Width = Right - Left
        ReturnedRectangle.Height = Bottom - Top
        ReturnedRectangle.X -= 10
        ReturnedRectangle.Y -= 10
        ReturnedRectangle.Width += 20
        ReturnedRectangle.Height += 20
        Return ReturnedRectangle
    End Function
#End Region

#Region "Connection text"
    ''' <summary>
    ''' Stores the text position as a percentage of the connection's length, using the straight
    ''' distance from the start. Points off the line are ignored. Example: a point 50 from the start
    ''' of a 200-long connection stores "25".
    ''' </summary>
    Public Sub MoveConnectionTextToPoint(ByVal RootGraphicalElement As VeltaNoGraphicalElement, ByVal NewPosition As Point)
        Dim AbsolutePoint = Me(RootGraphicalElement, False, True, 0)
        Dim NewRelativePoint As New Point(NewPosition.X - AbsolutePoint.X, NewPosition.Y - AbsolutePoint.Y)
        If Not Me.PointOverlaps(RootGraphicalElement, NewRelativePoint) Then Exit Sub
        Dim Distance As Double
        Distance = Sqrt(NewRelativePoint.X ^ 2 + NewRelativePoint.Y ^ 2)
        Me.Class("Text position", True).SetValue(Me, (Distance / Me.Length * 100).ToString, True, False)
    End Sub

    ''' <summary>
    ''' Works like MoveConnectionTextToPoint but for the wire text. When a cable indicator is given,
    ''' the distance shifts by two thirds of its width toward the top-right end, so a width of 90
    ''' adds or subtracts 60.
    ''' </summary>
    Public Sub MoveWireTextToPoint(ByVal RootGraphicalElement As VeltaNoGraphicalElement, ByVal NewPosition As Point, Optional ByVal ReferencedCableIndicator As VeltaNoCableIndicator = Nothing)
        Dim AbsolutePoint = Me(RootGraphicalElement, False, True, 0)
        Dim NewRelativePoint As New Point(NewPosition.X - AbsolutePoint.X, NewPosition.Y - AbsolutePoint.Y)
        If Not Me.PointOverlaps(RootGraphicalElement, NewRelativePoint) Then Exit Sub
        Dim WireTextObject As VeltaNoTextObject = WireText
        Dim Distance As Double
        Distance = Sqrt(NewRelativePoint.X ^ 2 + NewRelativePoint.Y ^ 2)
        If ReferencedCableIndicator IsNot Nothing Then
            Distance += MoveTextTowardTopRightDirection() * (2 * (ReferencedCableIndicator.Width / 3))
        End If
        Me.Class("Wire text position", True).SetValue(Me, (Distance / Me.Length * 100).ToString, True, False)
    End Sub

    ''' <summary>
    ''' Distances are measured from the start. So +1 moves toward Point1 when Point1 is the
    ''' top-right end, and -1 moves back toward the start otherwise.
    ''' </summary>
    Private Function MoveTextTowardTopRightDirection() As Integer
        Select Case True
            Case MostTopRightPoint Is Me.Point1
                Return 1
            Case Else
                Return -1
        End Select
    End Function
#End Region

    ''' <summary>
    ''' Empty override: a connection performs no connection update of its own here.
    ''' </summary>
    Public Overrides Sub UpdateConnections()
    End Sub

    ''' <summary>
    ''' Sends uppercase query names, some with two aliases, to the helpers below. List queries fill
    ''' ResultList. COLOR and GETDISPLAYEDNUMBER set the single value through QueryResult(True).
    ''' Unknown names go to the base class.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim Results As New List(Of VeltaNoObject)
        Select Case BaseQuery
            Case "GETEQUIPOTENTIAL", "GETNET"
                QueryResult.ResultList = Me.GetEquipotential
            Case "GETNETBRANCH", "GetNetBranches".ToUpper
                QueryResult.ResultList = Me.GetNetBranch
            Case "COLOR"
                QueryResult(True) = Me.Class("Drawing color", True).GetValue(Me, True)
            Case "CONNECTEDELEMENTS", "GetConnectedElements".ToUpper
                ' GetConnectedElements adds to the result object it receives and returns it, so
                ' earlier contents are kept.
                QueryResult = Me.GetConnectedElements(QueryResult)
            Case "GETDISPLAYEDNUMBER"
                QueryResult(True) = Me.GetDisplayedNumber
            Case "GETASSOCIATEDWIRES"
                QueryResult.ResultList = Me.GetAllWires()
            Case "GetCableIndicatorWire".ToUpper
                QueryResult.ResultList = Me.GetCableIndicatorWire()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    ''' <summary>
    ''' Returns the wires of the cable represented by the enclosing cable representation block. The
    ''' list is empty when there is no such block or it has no cable.
    ''' </summary>
    Private Function GetCableIndicatorWire() As List(Of VeltaNoObject)
        Dim Results As New List(Of VeltaNoObject)
        If Me.UnderCableRepresentationBlock IsNot Nothing AndAlso Me.UnderCableRepresentationBlock.RepresentedCable IsNot Nothing Then
            For Each AssociatedWire As VeltaNoWire In Me.AssociatedWires(Me.UnderCableRepresentationBlock.RepresentedCable).List
                Results.Add(AssociatedWire)
            Next
        End If
        Return Results
    End Function

    ''' <summary>
    ''' Combines associated net branches whose class derives from "Single wire" with every wire from
    ''' AssociatedWires(Nothing). Net branches without a class are skipped.
    ''' </summary>
    Public Overrides Function GetAllWires() As List(Of VeltaNoObject)
        Dim Results As New List(Of VeltaNoObject)
        For Each AssociatedNetBranch As VeltaNoNetBranch In Me.AssociatedNetBranches.List
            If AssociatedNetBranch.Class IsNot Nothing AndAlso AssociatedNetBranch.Class.IsSubClassOf("Single wire", True) Then
                Results.Add(AssociatedNetBranch)
            End If
        Next
        For Each AssociatedWire As VeltaNoWire In Me.AssociatedWires(Nothing).List
            Results.Add(AssociatedWire)
        Next
        Return Results
    End Function

    ''' <summary>
    ''' Copies the associated net branches into a new list. If the loop throws, an empty list is
    ''' returned rather than a partial one.
    ''' </summary>
    Private Function GetNetBranch() As List(Of VeltaNoObject)
        Dim Results As New List(Of VeltaNoObject)
        Try
            For Each AssociatedNetBranch As VeltaNoNetBranch In Me.AssociatedNetBranches.List
                Results.Add(AssociatedNetBranch)
            Next
            Return Results
        Catch ex As Exception
            Return New List(Of VeltaNoObject)
        End Try
    End Function

    ''' <summary>
    ''' Outside a cable representation block, every associated wire is returned. Inside one, only
    ''' wires whose parent cable's topmost cable is the represented cable are returned.
    ''' </summary>
    Private Function GetAssociatedWires() As List(Of VeltaNoObject)
        Dim Results As New List(Of VeltaNoObject)
        Select Case True
            Case Me.UnderCableRepresentationBlock Is Nothing
                For Each AssociatedWire As VeltaNoWire In Me.AssociatedWires(Nothing).List
                    Results.Add(AssociatedWire)
                Next
            Case Else
                For Each AssociatedWire As VeltaNoWire In Me.AssociatedWires(Nothing).List
                    If AssociatedWire.ParentCable.TopMostCable Is Me.UnderCableRepresentationBlock.RepresentedCable Then Results.Add(AssociatedWire)
                Next
        End Select
        Return Results
    End Function

    ''' <summary>
    ''' Returns the connection text's value, or an empty string when there is no connection text.
    ''' </summary>
    Public Function GetDisplayedNumber() As String
        Dim Results As String = ""
        If Me.ConnectionText IsNot Nothing Then
            Results = Me.ConnectionText.Value(True)
        End If
        Return Results
    End Function

    ''' <summary>
    ''' Adds each connected work-object port that is not already in the result list and joins the
    ''' ports' string values with " / " in the single value. For example, ports "A1" then "B2" give
    ''' "A1 / B2", and an existing non-empty value is extended rather than replaced.
    ''' </summary>
    Public Function GetConnectedElements(ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        For Each ConnectionPort As VeltaNoConnectionPort In Me.GetConnectedWorkObjectPorts(Nothing, False).List
            If QueryResult.ResultList.Contains(ConnectionPort) = False Then
                QueryResult.ResultList.Add(ConnectionPort)
                Dim ConnectionPortInternalNumber As String = ConnectionPort(True)
                If QueryResult(True) = "" Then
                    QueryResult(True) = ConnectionPortInternalNumber
                Else
                    QueryResult(True) = QueryResult(True) & " / " & ConnectionPortInternalNumber
                End If
            End If
        Next
        Return QueryResult
    End Function

End Class
