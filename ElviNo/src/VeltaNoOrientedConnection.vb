' Models a junction where several connection points overlap, and records in the object's
' "Orientation" property which routes across that junction are drawn and allowed. The routes are
' stored as decimal flags, one digit per route (see OrientationPaths). The constructor links the
' object to the overlapping points and then stores the orientation. Cached views of the linked
' points, the saved value, an orientable-points helper and the drawing paths are built lazily and
' cleared together by ResetCashedValues. GetOrientedConnectionGraphicsPath turns each set digit
' into a line, and IsConnectionPathAllowed uses HasPath on the same digits to decide whether
' routing may pass from one connection to another.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Public Class VeltaNoOrientedConnection
    Inherits VeltaNoWorkObject

    ''' <summary>
    ''' Builds an empty object for the creation path selected by the flag; no links or orientation
    ''' are set here.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject, ByVal ConnectionPointsOnPosition As VeltaNoOrientableConnectionPoints, _
                   ByVal Orientation As Integer)
        MyBase.New(Parent, "Oriented Connection Point", Nothing, False, False, True, Nothing, False, Nothing)
        ' When base construction fails, the object is left unlinked and no child-added event is
        ' raised.
        If CreationError = True Then Exit Sub

        ' Linking must come first, because UpdateOrientation resets the graphical caches of the
        ' points reached through these links.
        LinkToOverlappingConnectionPoints(ConnectionPointsOnPosition)
        UpdateOrientation(Orientation)

        ' The event is raised last, so the new child is already linked and oriented when it is
        ' announced.
        Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    ''' <summary>
    ''' Links this object to each point that the helper reports as overlapping at the junction;
    ''' these links are later read back by OverlappingConnectionPoints.
    ''' </summary>
    Private Sub LinkToOverlappingConnectionPoints(ByVal ConnectionPointsOnPosition As VeltaNoOrientableConnectionPoints)
        For Each OneConnectionPoint As VeltaNoConnectionPoint In ConnectionPointsOnPosition.OverlappingConnectionPoints
            LinkWith(OneConnectionPoint, "", Nothing, True)
        Next
    End Sub

    ''' <summary>
    ''' Nothing means not built yet; ResetCashedValues sets it back to Nothing.
    ''' </summary>
    Private _CashedOverlappingConnectionPoints As List(Of VeltaNoConnectionPoint)
    ''' <summary>
    ''' Filters every object linked with direction NONE and an empty key down to the connection
    ''' points. Other linked object types are skipped, and the list stays fixed until the next
    ''' reset.
    ''' </summary>
    Private ReadOnly Property OverlappingConnectionPoints As List(Of VeltaNoConnectionPoint)
        Get
            If _CashedOverlappingConnectionPoints Is Nothing Then
                _CashedOverlappingConnectionPoints = New List(Of VeltaNoConnectionPoint)
                For Each ObjetOnCurrentPosition As VeltaNoObject In LinkedObjects(VeltaNoRelationalLink.LinkDirections.NONE, "").List
                    Dim CurrentConnectionPoinrt As VeltaNoConnectionPoint = TryCast(ObjetOnCurrentPosition, VeltaNoConnectionPoint)
                    If CurrentConnectionPoinrt IsNot Nothing Then _CashedOverlappingConnectionPoints.Add(CurrentConnectionPoinrt)
                Next
            End If
            Return _CashedOverlappingConnectionPoints
        End Get
    End Property

    ''' <summary>
    ''' -1 is the "not read yet" marker that ResetCashedValues restores.
    ''' </summary>
    Private _CashedConnectionPointsConfiguration As Integer = -1
    ''' <summary>
    ''' Reads the class property named "Orientation", the same one behind SavedOrientation, and
    ''' casts the integer to the helper's configuration enum.
    ''' </summary>
    Private ReadOnly Property ConnectionPointsConfiguration As VeltaNoOrientableConnectionPoints.ConnectionPointsConfigurations
        Get
            If _CashedConnectionPointsConfiguration = -1 Then
                Dim ConfigurationPropertyDefinition As VeltaNoPropertyDefinition = Me.Class.Item("Orientation", True)
                _CashedConnectionPointsConfiguration = CInt(ConfigurationPropertyDefinition.GetValue(Me, True))
            End If
            Return CType(_CashedConnectionPointsConfiguration, VeltaNoOrientableConnectionPoints.ConnectionPointsConfigurations)
        End Get
    End Property

    ''' <summary>
    ''' -1 is the "not read yet" marker; any real value is re-read from the class property after a
    ''' reset.
    ''' </summary>
    Private _CashedSavedOrientation As Integer = -1
    Private Property SavedOrientation As Integer
        Get
            If _CashedSavedOrientation = -1 Then
                Dim OrientationPropertyDefinition As VeltaNoPropertyDefinition = Me.Class.Item("Orientation", True)
                _CashedSavedOrientation = CInt(OrientationPropertyDefinition.GetValue(Me, True))
            End If
            Return _CashedSavedOrientation
        End Get
        Set(value As Integer)
            ' The value is written as text through the class definition, and the caches are
            ' cleared so the next read returns the new value. Setting 0 deletes the object, since
            ' a junction with no routes is not kept.
            Me.Class("Orientation", True).SetValue(Me, value.ToString, True, False)
            ResetCashedValues(False, Nothing)
            If value = 0 Then DeleteObject(False, False, False, False)
        End Set
    End Property

    Private _CashedCurrentOrientableConnectionPoints As VeltaNoOrientableConnectionPoints = Nothing
    Private ReadOnly Property CurrentOrientableConnectionPoints As VeltaNoOrientableConnectionPoints
        Get
            ' Builds the helper from the current overlapping points, so it is rebuilt after every
            ' reset that clears those points.
            If _CashedCurrentOrientableConnectionPoints Is Nothing Then _
            _CashedCurrentOrientableConnectionPoints = New VeltaNoOrientableConnectionPoints(OverlappingConnectionPoints)
            Return _CashedCurrentOrientableConnectionPoints
        End Get
    End Property

    ''' <summary>
    ''' As a structure, the default value is an empty rectangle, which the getter below fills in on
    ''' first use.
    ''' </summary>
    Private Shared _OrientedDisplayArea As Rectangle = Nothing
    Public Shared ReadOnly Property OrientedDisplayArea As Rectangle
        Get
            ' This is filled once for all instances: width and height are 260 and X = Y = -130, so
            ' the square spans -130..130 on both axes around the origin.
            If _OrientedDisplayArea.IsEmpty Then
                _OrientedDisplayArea.Width = 260
                _OrientedDisplayArea.Height = _OrientedDisplayArea.Width

                _OrientedDisplayArea.X = -CInt(_OrientedDisplayArea.Width / 2)
                _OrientedDisplayArea.Y = -CInt(_OrientedDisplayArea.Height / 2)
            End If
            Return _OrientedDisplayArea
        End Get
    End Property

    Private Shared _CashedCenterErasePath As GraphicsPath
    ''' <summary>
    ''' Shared by every instance and built once from the same square, so callers must not dispose or
    ''' change it.
    ''' </summary>
    Public Shared ReadOnly Property CenterErasePath As GraphicsPath
        Get
            If _CashedCenterErasePath Is Nothing Then
                _CashedCenterErasePath = New GraphicsPath()
                _CashedCenterErasePath.AddRectangle(OrientedDisplayArea)
            End If
            Return _CashedCenterErasePath
        End Get
    End Property

    Private _CashedOrientedConnectionGraphicsPaths As List(Of GraphicsPath)
    ''' <summary>
    ''' The list belongs to this instance; its paths are disposed by ResetCashedValues, so callers
    ''' must not keep them past a reset.
    ''' </summary>
    Public ReadOnly Property OrientedConnectionGraphicsPaths As List(Of GraphicsPath)
        Get
            If _CashedOrientedConnectionGraphicsPaths Is Nothing Then
                _CashedOrientedConnectionGraphicsPaths = New List(Of GraphicsPath)
                _CashedOrientedConnectionGraphicsPaths = GetOrientedConnectionGraphicsPath()
            End If
            Return _CashedOrientedConnectionGraphicsPaths
        End Get
    End Property

    ''' <summary>
    ''' This is the default property, so obj(zoom) works. It borrows the pen of the connection that
    ''' owns the first overlapping point and returns Nothing when no points are linked.
    ''' </summary>
    Default Public ReadOnly Property LinePen(ByVal ZoomRatio As Single) As System.Drawing.Pen
        Get
            If OverlappingConnectionPoints.Count > 0 Then
                Return OverlappingConnectionPoints.Item(0).ParentConnectionObject.ConnectionPen(ZoomRatio)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private ReadOnly Property ParentGraphicalObject As VeltaNoGraphicalObject
        Get
            ' Returns Nothing when the parent is not a graphical object.
            Return TryCast(Parent(False), VeltaNoGraphicalObject)
        End Get
    End Property

    ''' <summary>
    ''' Returns False, after deleting this object, when the junction no longer holds. That happens
    ''' if fewer than three points overlap, if the saved route flags are not among the helper's
    ''' possible orientations, or if any point overlapping the first linked point is not linked
    ''' here.
    ''' </summary>
    Public Function Verify() As Boolean
        Dim Result As Boolean = True
        Const MinimumConnectionPointAllowed As Integer = 3

        ' The helper checks itself first; its result is not used here.
        CurrentOrientableConnectionPoints.Verify()

        If OverlappingConnectionPoints.Count < MinimumConnectionPointAllowed Then
            DeleteObject(True, False, False, False)
            Return False
        End If

        ' The SavedOrientation read here re-reads the property if a reset occurred.
        If CurrentOrientableConnectionPoints.PossibleOrientations().Contains(SavedOrientation) = False Then
            DeleteObject(True, False, False, False)
            Return False
        End If

        If OverlappingConnectionPoints.Count > 0 Then
            Dim BasicConnectionPoint As VeltaNoConnectionPoint = OverlappingConnectionPoints.Item(0)
            ' Compares against what the first point sees at its position, so a point that newly
            ' moved onto the junction invalidates this object.
            Dim OtherConnectionsPoints As VeltaNoDictionary = BasicConnectionPoint.GetOverlappingConnectionPoints()
            For Each OtherConnectionPoint As VeltaNoConnectionPoint In OtherConnectionsPoints.List
                If OverlappingConnectionPoints.Contains(OtherConnectionPoint) = False Then
                    DeleteObject(True, False, False, False)
                    Return False
                End If
            Next
        End If

        Return Result
    End Function

    Public Function Index(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As String
        ' Uses the first linked point's index as the junction's index; with no linked points,
        ' List.Item throws ArgumentOutOfRangeException.
        Return OverlappingConnectionPoints.Item(0).Index(RootGraphicalElement)
    End Function

    ''' <summary>
    ''' If the base reset reports False, this method returns at once and none of this class's caches
    ''' are cleared.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, _
                                                Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False

        _CashedOverlappingConnectionPoints = Nothing
        _CashedConnectionPointsConfiguration = -1
        _CashedSavedOrientation = -1
        _CashedCurrentOrientableConnectionPoints = Nothing

        ' GraphicsPath holds GDI+ resources, so each path is disposed before the list reference is
        ' dropped.
        If _CashedOrientedConnectionGraphicsPaths IsNot Nothing Then
            For Each OneGraphicsPath As GraphicsPath In _CashedOrientedConnectionGraphicsPaths
                OneGraphicsPath.Dispose()
            Next
        End If
        _CashedOrientedConnectionGraphicsPaths = Nothing

        Return True
    End Function

    ''' <summary>
    ''' After the flags change, each overlapping point's graphical caches are reset so it is redrawn
    ''' with the new routes. A value of 0 has already deleted this object in the setter.
    ''' </summary>
    Public Sub UpdateOrientation(ByVal NewOrientation As Integer)
        SavedOrientation = NewOrientation
        For Each ConnectionPoint As VeltaNoConnectionPoint In CurrentOrientableConnectionPoints.OverlappingConnectionPoints
            ConnectionPoint.ResetGraphicalCashes(False, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' The members run from the highest decimal digit of the saved value to the lowest:
    ''' TopRightOblic is the 100000 digit and VerticalCrossLine is the 1 digit. HasPath and
    ''' GetOrientedConnectionGraphicsPath both rely on this order.
    ''' </summary>
    Private Enum OrientationPaths As Integer
        TopRightOblic
        TopLeftOblic
        BottomLeftOblic
        BottomRightOblic
        HorizontalCrossLine
        VerticalCrossLine
    End Enum

    ''' <summary>
    ''' Peels the digits off from the largest place value down, adding one line per set digit. For
    ''' example, 100110 gives a line for 100000, leaves 110, skips 10000 and 1000, adds lines for
    ''' 100 and 10, and ends at 0, so three paths result.
    ''' </summary>
    Private Function GetOrientedConnectionGraphicsPath() As List(Of GraphicsPath)
        Dim Result As New List(Of GraphicsPath)

        Dim SavedOrientationTemp As Integer = SavedOrientation

        Dim CurrentOrientedDisplayArea As Rectangle = OrientedDisplayArea

        ' With the -130..130 square, this line runs from (0,130) to (130,0).
        If SavedOrientationTemp >= 100000 Then
            Dim TopCenter As New Point(CurrentOrientedDisplayArea.X + CInt(CurrentOrientedDisplayArea.Width / 2), _
                    CurrentOrientedDisplayArea.Y + CurrentOrientedDisplayArea.Height)
            Dim RightCenter As New Point(CurrentOrientedDisplayArea.X + CurrentOrientedDisplayArea.Width, _
                        CurrentOrientedDisplayArea.Y + CInt(CurrentOrientedDisplayArea.Height / 2))
            Dim ObliqueLinePath As New GraphicsPath
            ObliqueLinePath.AddLine(TopCenter, RightCenter)
            Result.Add(ObliqueLinePath)
            SavedOrientationTemp -= 100000
        End If

        ' This line runs from (0,130) to (-130,0).
        If SavedOrientationTemp >= 10000 Then
            Dim TopCenter As New Point(CurrentOrientedDisplayArea.X + CInt(CurrentOrientedDisplayArea.Width / 2), _
                    CurrentOrientedDisplayArea.Y + CurrentOrientedDisplayArea.Height)
            Dim LeftCenter As New Point(CurrentOrientedDisplayArea.X, _
                        CurrentOrientedDisplayArea.Y + CInt(CurrentOrientedDisplayArea.Height / 2))
            Dim ObliqueLinePath As New GraphicsPath
            ObliqueLinePath.AddLine(TopCenter, LeftCenter)
            Result.Add(ObliqueLinePath)
            SavedOrientationTemp -= 10000
        End If

        ' This line runs from (-130,0) to (0,-130).
        If SavedOrientationTemp >= 1000 Then
            Dim LeftCenter As New Point(CurrentOrientedDisplayArea.X, _
                        CurrentOrientedDisplayArea.Y + CInt(CurrentOrientedDisplayArea.Height / 2))
            Dim BottomCenter As New Point(CurrentOrientedDisplayArea.X + CInt(CurrentOrientedDisplayArea.Width / 2), _
                        CurrentOrientedDisplayArea.Y)
            Dim ObliqueLinePath As New GraphicsPath
            ObliqueLinePath.AddLine(LeftCenter, BottomCenter)
            Result.Add(ObliqueLinePath)
            SavedOrientationTemp -= 1000
        End If

        ' This line runs from (0,-130) to (130,0).
        If SavedOrientationTemp >= 100 Then
            Dim BottomCenter As New Point(CurrentOrientedDisplayArea.X + CInt(CurrentOrientedDisplayArea.Width / 2), _
                        CurrentOrientedDisplayArea.Y)
            Dim RightCenter As New Point(CurrentOrientedDisplayArea.X + CurrentOrientedDisplayArea.Width, _
                        CurrentOrientedDisplayArea.Y + CInt(CurrentOrientedDisplayArea.Height / 2))
            Dim ObliqueLinePath As New GraphicsPath
            ObliqueLinePath.AddLine(BottomCenter, RightCenter)
            Result.Add(ObliqueLinePath)
            SavedOrientationTemp -= 100
        End If

        ' This is the full horizontal line through the centre, from (-130,0) to (130,0).
        If SavedOrientationTemp >= 10 Then
            Dim LeftCenter As New Point(CurrentOrientedDisplayArea.X, _
                        CurrentOrientedDisplayArea.Y + CInt(CurrentOrientedDisplayArea.Height / 2))
            Dim RightCenter As New Point(CurrentOrientedDisplayArea.X + CurrentOrientedDisplayArea.Width, _
                        CurrentOrientedDisplayArea.Y + CInt(CurrentOrientedDisplayArea.Height / 2))
            Dim CrossLinePath As New GraphicsPath
            CrossLinePath.AddLine(LeftCenter, RightCenter)
            Result.Add(CrossLinePath)
            SavedOrientationTemp -= 10
        End If

        ' This is the full vertical line from (0,-130) to (0,130); what remains of the value is
        ' not reduced further.
        If SavedOrientationTemp >= 1 Then
            Dim TopCenter As New Point(CurrentOrientedDisplayArea.X + CInt(CurrentOrientedDisplayArea.Width / 2), _
                        CurrentOrientedDisplayArea.Y)
            Dim BottomCenter As New Point(CurrentOrientedDisplayArea.X + CInt(CurrentOrientedDisplayArea.Width / 2), _
                        CurrentOrientedDisplayArea.Y + CurrentOrientedDisplayArea.Height)
            Dim CrossLinePath As New GraphicsPath
            CrossLinePath.AddLine(TopCenter, BottomCenter)
            Result.Add(CrossLinePath)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Wherever a fact cannot be found (missing points, same point, no owning connection, no saved
    ''' routes, or an angle that is not axis-aligned), the result is True. The result is False only
    ''' for a returning step or when the route needed between the two directions has its digit
    ''' clear.
    ''' </summary>
    Public Function IsConnectionPathAllowed(ByVal FromConnectionPoint As VeltaNoConnectionPoint, _
                                            ByVal ToConnectionPoint As VeltaNoConnectionPoint, _
                                            Optional ByVal ProcessedConnectionPoints As VeltaNoDictionary = Nothing) As Boolean
        If FromConnectionPoint Is Nothing Or ToConnectionPoint Is Nothing Then Return True
        If FromConnectionPoint Is ToConnectionPoint Then Return True

        Dim RootOrientedConnection As VeltaNoConnection = FromConnectionPoint.ParentConnectionObject
        If RootOrientedConnection Is Nothing Then Return True

        If ProcessedConnectionPoints IsNot Nothing Then
            ' The returning check runs only when the caller passes its list of already processed
            ' points.
            If IsReturningConnection(FromConnectionPoint, ProcessedConnectionPoints) = True Then Return False
        End If

        Dim TargetConnection As VeltaNoConnection = ToConnectionPoint.ParentConnectionObject
        If TargetConnection Is Nothing Then Return True

        If SavedOrientation = 0 Then Return True

        ' Direction is the angle of each connection at the end that sits on this junction.
        Dim StartDirection As ConnectionDirections = GetConnectionDirection(RootOrientedConnection)
        If StartDirection = ConnectionDirections.Undefined Then Return True

        Dim TargetDirection As ConnectionDirections = GetConnectionDirection(TargetConnection)
        If TargetDirection = ConnectionDirections.Undefined Then Return True

        ' For example, a start of Right (angle 0) and a target of Down (270) needs
        ' BottomRightOblic. With 100110, (100110 Mod 1000)/100 = 1.1, which CInt turns into 1, so
        ' the route is allowed. Pairs with the same direction fall through to True.
        Select Case StartDirection
            Case ConnectionDirections.Right
                Select Case TargetDirection
                    Case ConnectionDirections.Up
                        If HasPath(OrientationPaths.TopRightOblic) Then Return True Else Return False
                    Case ConnectionDirections.Left
                        If HasPath(OrientationPaths.HorizontalCrossLine) Then Return True Else Return False
                    Case ConnectionDirections.Down
                        If HasPath(OrientationPaths.BottomRightOblic) Then Return True Else Return False
                    Case Else
                        'ok
                End Select
            Case ConnectionDirections.Up
                Select Case TargetDirection
                    Case ConnectionDirections.Right
                        If HasPath(OrientationPaths.TopRightOblic) Then Return True Else Return False
                    Case ConnectionDirections.Down
                        If HasPath(OrientationPaths.VerticalCrossLine) Then Return True Else Return False
                    Case ConnectionDirections.Left
                        If HasPath(OrientationPaths.TopLeftOblic) Then Return True Else Return False
                    Case Else
                        'ok
                End Select
            Case ConnectionDirections.Left
                Select Case TargetDirection
                    Case ConnectionDirections.Down
                        If HasPath(OrientationPaths.BottomLeftOblic) Then Return True Else Return False
                    Case ConnectionDirections.Right
                        If HasPath(OrientationPaths.HorizontalCrossLine) Then Return True Else Return False
                    Case ConnectionDirections.Up
                        If HasPath(OrientationPaths.TopLeftOblic) Then Return True Else Return False
                    Case Else
                        'ok
                End Select
            Case ConnectionDirections.Down
                Select Case TargetDirection
                    Case ConnectionDirections.Right
                        If HasPath(OrientationPaths.BottomRightOblic) Then Return True Else Return False
                    Case ConnectionDirections.Up
                        If HasPath(OrientationPaths.VerticalCrossLine) Then Return True Else Return False
                    Case ConnectionDirections.Left
                        If HasPath(OrientationPaths.BottomLeftOblic) Then Return True Else Return False
                End Select
        End Select

        Return True
    End Function

    Private Enum ConnectionDirections As Integer
        Right
        Up
        Left
        Down
        Undefined
    End Enum

    ''' <summary>
    ''' Finds which end of the connection sits on this junction by comparing index strings. On each
    ''' linked point, Position is checked before Point1, and the first match wins.
    ''' </summary>
    Private Function GetConnectionDirection(ByVal CurrentConnection As VeltaNoConnection) As ConnectionDirections
        Dim Result As ConnectionDirections = ConnectionDirections.Undefined
        Dim ConnectionPointToShow As VeltaNoConnectionPoint = Nothing
        For Each OneOverlapingConnectionPointObject As VeltaNoConnectionPoint In OverlappingConnectionPoints
            Select Case True
                Case CurrentConnection.Position.Index(CurrentConnection.TopLevelParentGraphicalObject) = _
                    OneOverlapingConnectionPointObject.Index(OneOverlapingConnectionPointObject.TopLevelParentGraphicalObject)
                    ConnectionPointToShow = TryCast(CurrentConnection.Position, VeltaNoConnectionPoint)
                    Exit For
                Case CurrentConnection.Point1.Index(CurrentConnection.TopLevelParentGraphicalObject) = _
                    OneOverlapingConnectionPointObject.Index(OneOverlapingConnectionPointObject.TopLevelParentGraphicalObject)
                    ConnectionPointToShow = TryCast(CurrentConnection.Point1, VeltaNoConnectionPoint)
                    Exit For
            End Select
        Next
        Dim CurrentOrientation As Single
        If ConnectionPointToShow Is Nothing Then Return ConnectionDirections.Undefined
        CurrentOrientation = CurrentConnection.Orientation(CurrentConnection.TopLevelParentGraphicalObject, ConnectionPointToShow)
        ' Only exact angles of 0, 90, 180, 270 or 360 map to a direction; any other angle gives
        ' Undefined.
        Select Case CurrentOrientation
            Case 0, 360
                Result = ConnectionDirections.Right
            Case 90
                Result = ConnectionDirections.Up
            Case 180
                Result = ConnectionDirections.Left
            Case 270
                Result = ConnectionDirections.Down
            Case Else
                Result = ConnectionDirections.Undefined
        End Select
        Return Result
    End Function

    ''' <summary>
    ''' Isolates one digit by taking Mod of the next higher power of ten and dividing by its own
    ''' place value. Because the digits are 0 or 1, the fraction left over is below 0.5, so CInt
    ''' rounds it back to the digit.
    ''' </summary>
    Private Function HasPath(ByVal SourcePath As OrientationPaths) As Boolean
        Select Case SourcePath
            Case OrientationPaths.TopRightOblic
                If CInt(SavedOrientation / 100000) = 1 Then Return True
            Case OrientationPaths.TopLeftOblic
                If CInt((SavedOrientation Mod 100000) / 10000) = 1 Then Return True
            Case OrientationPaths.BottomLeftOblic
                If CInt((SavedOrientation Mod 10000) / 1000) = 1 Then Return True
            Case OrientationPaths.BottomRightOblic
                If CInt((SavedOrientation Mod 1000) / 100) = 1 Then Return True
            Case OrientationPaths.HorizontalCrossLine
                If CInt((SavedOrientation Mod 100) / 10) = 1 Then Return True
            Case OrientationPaths.VerticalCrossLine
                If CInt((SavedOrientation Mod 10) / 1) = 1 Then Return True
        End Select
        Return False
    End Function

    Public Overrides Function CanPasteOn(ByVal ObjectToPasteOn As VeltaNoObject) As AllowAsChildStatuses
        Dim TargetGraphicalObject As VeltaNoGraphicalObject = TryCast(ObjectToPasteOn, VeltaNoGraphicalObject)
        ' Any graphical object is accepted as a paste target; anything else is decided by the base
        ' class.
        If TargetGraphicalObject IsNot Nothing Then
            Return AllowAsChildStatuses.Allow
        Else
            Return MyBase.CanPasteOn(ObjectToPasteOn)
        End If
    End Function

    ''' <summary>
    ''' True only when both FromConnectionPoint and the other end of its connection are in the
    ''' processed list and FromConnectionPoint sits at the lower index. If either is absent, or the
    ''' point has no connection, the result is False.
    ''' </summary>
    Private Function IsReturningConnection(ByVal FromConnectionPoint As VeltaNoConnectionPoint, _
                                           ByVal ProcessedConnectionPoints As VeltaNoDictionary) As Boolean
        If FromConnectionPoint Is Nothing OrElse FromConnectionPoint.ParentConnectionObject Is Nothing Then Return False
        If ProcessedConnectionPoints Is Nothing Then Return False
        Dim IndexOfFromConnectionOnList As Integer = ProcessedConnectionPoints.List.IndexOf(FromConnectionPoint)
        If IndexOfFromConnectionOnList = -1 Then Return False
        Dim IndexOfOtherConnectionOnList As Integer = _
            ProcessedConnectionPoints.List.IndexOf(FromConnectionPoint.ParentConnectionObject.GetOtherConnectionPoint(FromConnectionPoint))
        If IndexOfOtherConnectionOnList = -1 Then Return False
        If IndexOfFromConnectionOnList < IndexOfOtherConnectionOnList Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The paste parent chosen first is also used as the secondary parent.
    ''' </summary>
    Public Overrides Function GetSecondaryPasteParent(ByVal PrimaryPasteParent As VeltaNoObject) As VeltaNoObject
        Return PrimaryPasteParent
    End Function

End Class
