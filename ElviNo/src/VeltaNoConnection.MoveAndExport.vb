' Moves, classifies, sorts, exports, hit-tests and upgrades a connection line. Move pulls
' neighbouring connections along through StretchIfRequired, but only when they line up with the
' move, and drags overlapping harness accessories. It then clears cached values on attached work
' blocks and on connections that hold crossing data. The SortConnectionsBasedOnGraphicalPosition
' overloads all lead into the List(Of VeltaNoObject) version, which builds string keys from sheet
' and end-point indices. GetExportedObjects appends the line, then passes the same list through
' GetExportedConnectionText and GetExportedWireText, each appending its own objects.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>
''' Represents an electrical connection line on a drawing
''' </summary>
Partial Public Class VeltaNoConnection
    Inherits VeltaNoGraphicalBlock
    Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier

    ''' <summary>
    ''' Verifies whether the current object is an external connection or not
    ''' </summary>
    ''' <returns>True if it is an external wire</returns>
    Private Function CheckIfIsExternalWire() As Boolean
        'If the connection is in a graphical grouping, then it won't be considered as an external wire
        If ParentGraphicalGrouping IsNot Nothing Then Return False

        ' Starts from the Position end, gathers the connection points linked to it and keeps the
        ' ports that those points represent. Points with no represented port are ignored.
        Dim ConnPoint1 = CType(Position, VeltaNoConnectionPoint)
        Dim Connected As List(Of VeltaNoConnectionPoint) = ConnPoint1.GetConnectedConnectionPoints(Nothing, Nothing, False, False)
        Dim Connected2 As New VeltaNoDictionary
        For Each CP In Connected
            If CP.RepresentedConnectionPort IsNot Nothing Then
                Connected2.Add(CP.RepresentedConnectionPort, "")
            End If
        Next

        ' With fewer than two ports there is no second end to compare, so the wire is not treated
        ' as external.
        If Connected2.Count < 2 Then Return False

        ' A ground among the ports turns off the location-mismatch rule below, although an
        ' unlocated non-ground port still counts.
        Dim HasGND As Boolean = False
        For Each ConnPort In Connected2.List
            If TypeOf CType(ConnPort, VeltaNoConnectionPort).Parent(False) Is VeltaNoGround Then
                HasGND = True
                Exit For
            End If
        Next

        Dim Location As VeltaNoLocation = Nothing
        For Each ConnPort As VeltaNoConnectionPort In Connected2.List
            Select Case True
                ' Any port without a location whose parent is not a ground makes the wire external
                ' at once, whatever the other ports are.
                Case ConnPort.LocatedIn(False) Is Nothing AndAlso
                            TryCast(ConnPort.Parent(False), VeltaNoGround) Is Nothing
                    Return True
                Case Else
                    ' The first located port sets the reference top-most location, and later ports
                    ' are compared to it by reference. For example, ports in two different
                    ' top-most locations with no ground return True, while the same pair with a
                    ' ground port among them falls through.
                    If Location Is Nothing Then
                        If ConnPort.LocatedIn(False) IsNot Nothing Then Location = ConnPort.LocatedIn(False).TopMostLocation
                    Else
                        If ConnPort.LocatedIn(False) IsNot Nothing AndAlso Location IsNot ConnPort.LocatedIn(False).TopMostLocation And Not HasGND Then
                            Return True
                        End If
                    End If
            End Select
        Next

        ' Reached when every located port shares one top-most location, or when a ground was
        ' found.
        Return False
    End Function
    ''' <summary>
    ''' Called by a neighbouring connection's Move. Only the end that is the same object as
    ''' SourceConnectionPoint is moved, by Delta, at zoom 1 with no grid snapping. It exits when
    ''' stretching is off, when this connection already moved, when the point is neither end, or
    ''' when the move is not along the line.
    ''' </summary>
    Public Sub StretchIfRequired(GraphicalContext As VeltaNoDictionary, MovedObjects As VeltaNoDictionary,
                                 SourceConnectionPoint As VeltaNoConnectionPoint, Delta As Point)
        If Session.StretchConnection = False Then Exit Sub

        ' An ID in MovedObjects means this connection is already being moved in the same
        ' operation, so stretching it as well would apply Delta twice.
        If MovedObjects IsNot Nothing AndAlso MovedObjects.ContainsKey(ID) Then Exit Sub

        Dim TargetCP As VeltaNoConnectionPoint = Nothing

        Select Case True
            ' The ends are matched by reference, not by coordinates.
            Case SourceConnectionPoint Is Position : TargetCP = CType(Position, VeltaNoConnectionPoint)
            Case SourceConnectionPoint Is Point1 : TargetCP = CType(Point1, VeltaNoConnectionPoint)
        End Select

        If TargetCP Is Nothing Then Exit Sub

        If Not IsLinedUpWithRequiredDelta(TargetCP, Delta) Then Exit Sub

        TargetCP.Move(GraphicalContext, Delta, 1, VeltaNoGraphicalElement.GridSnapStatuses.None, MovedObjects, False, True)

        ' The stretched end can change where other lines cross this one, so their crossing caches
        ' are cleared.
        ResetCrossConnectionsOnOtherConnections()
    End Sub
    ''' <summary>
    ''' Measures the direction of Delta against a horizontal reference and requires an exact match
    ''' with the connection's orientation, allowing half-turns either way. For example, orientation
    ''' 90 accepts an angle of 90, of -90 (second case) or of 270 (third case). A diagonal delta
    ''' matches only a line with exactly that angle.
    ''' </summary>
    Public Function IsLinedUpWithRequiredDelta(ReferenceConnectionPoint As VeltaNoConnectionPoint, Delta As Point) As Boolean
        Dim AngleBetweenLines = VeltaNoGraphicalObject.GetAngleBetweenLines(New Point(2000, 0), New Point(0, 0), Delta, False)
        Select Case True
            Case AngleBetweenLines = Orientation(TopLevelParentGraphicalElement, Nothing) : Return True
            Case AngleBetweenLines + 180 = Orientation(TopLevelParentGraphicalElement, Nothing) : Return True
            Case AngleBetweenLines = Orientation(TopLevelParentGraphicalElement, Nothing) + 180 : Return True
            Case Else : Return False
        End Select
    End Function
    Public Overrides Sub Move(Context As VeltaNoDictionary, InputRelativeDelta As Point, ZoomRatio As Single,
                              SnapStatus As VeltaNoGraphicalElement.GridSnapStatuses,
                               Optional MovedObjects As VeltaNoDictionary = Nothing,
                              Optional ParentMove As Boolean = False, Optional MustRaiserefresh As Boolean = True)

        ' First obtain all connected hanress accessories
        Dim HarnessAccessories As VeltaNoDictionary = GetOverlappingHarnessAccessories()

        'Obtain a dictionary of connected work blocks/connections etc...
        'Needed in case we're deleting a harness, in which case the connected work blocks would be reset
        Dim ConnectedWorkObjects As VeltaNoDictionary
        ' Stretching is skipped while copying or during session-wide connection updates, so
        ' neighbours are not pulled by those operations.
        If Not CopyInProcess AndAlso Not Session.UpdateConnectionsInProgress Then

            'Also stretch the connected connections only if they are lined up, with the same delta
            For Each ConCP As VeltaNoConnectionPoint In ConnectionPoints.List
                ' Each key is the point passed on as the source, which the neighbour's
                ' StretchIfRequired matches against its own two ends.
                For Each KeyValue In ConCP.GetConnectedConnections(True)
                    Dim ConnectedCon As VeltaNoConnection = KeyValue.Value
                    Dim MovedCP As VeltaNoConnectionPoint = KeyValue.Key
                    If Not ConnectedCon Is Me Then ConnectedCon.StretchIfRequired(Context, MovedObjects, MovedCP, InputRelativeDelta)
                Next
            Next
        End If

        ' Collect connected elements if existing
        ConnectedWorkObjects = New VeltaNoDictionary
        ' For a harness, the points that share Point1's position are looked up before the base
        ' move changes that position. The position list is rebuilt first if it holds no entry for
        ' that index.
        If IsHarness Then
            If Not TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(Point1.Index(TopLevelParentGraphicalObject)) Then
                TopLevelParentGraphicalObject.ListConnectionPointsByPosition(TopLevelParentGraphicalObject.ListAllConnectionPoints(Nothing))
            End If
            ConnectedWorkObjects = TopLevelParentGraphicalObject.ConnectionPointPositionList(Point1.Index(TopLevelParentGraphicalObject))
        End If

        ' The base move shifts the connection itself, and its own connection points with it.
        MyBase.Move(Context, InputRelativeDelta, ZoomRatio, SnapStatus, MovedObjects, ParentMove, MustRaiserefresh)

        ' Accessories follow the wire only during normal moves, not during session connection
        ' updates or connection-type replacement.
        If Session.UpdateConnectionsInProgress = False AndAlso ReplacingConnectionType = False Then
            ' This is required only once, to prevent the connected accessories to be moved more than once
            For Each Accessory As VeltaNoHarnessAccessoryBlock In HarnessAccessories.List
                ' Accessories are moved only when a MovedObjects dictionary is supplied. Each one
                ' uses its own natural context and suppresses its refresh.
                If MovedObjects IsNot Nothing AndAlso Not MovedObjects.ContainsKey(Accessory.ID) Then           'Exclude accessories were already moved
                    Accessory.Move(Accessory.GetNaturalGraphicalContext(Nothing, Nothing), InputRelativeDelta, ZoomRatio, SnapStatus, MovedObjects, ParentMove, False)
                End If
            Next

        End If

        ' Reset the associated wires on connected work blocks
        For Each ConnP As VeltaNoConnectionPoint In ConnectedWorkObjects.List
            ' ConnectedWorkObjects is empty unless this is a harness, so for ordinary connections
            ' this loop does nothing.
            If ConnP.ParentWorkBlock IsNot Nothing Then
                ConnP.ParentWorkBlock.ResetCashedValues(True)
            End If
        Next

        ResetCashOnConnectedElements()

        'When moving a connection, this may affect the connections located on the same line
        'Reset the heavy stuff on all these connections
        ResetCrossConnectionsOnOtherConnections()
    End Sub
    ''' <summary>
    ''' Clears cached values, with False, only on connections of the same top-level object whose
    ''' crossing data is non-Nothing, leaving the others untouched.
    ''' </summary>
    Private Sub ResetCrossConnectionsOnOtherConnections()
        For Each Con In TopLevelParentGraphicalObject.ConnectionList
            If Con._CrossedConnections IsNot Nothing Then
                Con.ResetCashedValues(False)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Sort a group of connection objects based on their graphical position within the schematic
    ''' </summary>
    ''' <param name="Connections">Group of connections to sort</param>
    ''' <returns>A list of sorted connections</returns>
    Public Shared Function SortConnectionsBasedOnGraphicalPosition(
            Connections As VeltaNoDictionary) As VeltaNoDictionary
        ' Any failure while casting or sorting returns the input dictionary unchanged and
        ' unsorted.
        Try

            Dim ConList As New List(Of VeltaNoConnection)
            For Each Con In Connections.List
                ConList.Add(CType(Con, VeltaNoConnection))
            Next
            ' Delegates through the List(Of VeltaNoConnection) overload to the VeltaNoObject list
            ' version.
            Return SortConnectionsBasedOnGraphicalPosition(ConList)
        Catch ex As Exception
            Return Connections
        End Try
    End Function
    ''' <summary>
    ''' Sort a group of connection objects based on their graphical position within the schematic
    ''' </summary>
    Public Shared Function SortConnectionsBasedOnGraphicalPosition(ConnectionList As List(Of VeltaNoConnection)) As VeltaNoDictionary
        ' Widens the list so that the shared sorting overload can accept it.
        Dim Composites As New List(Of VeltaNoObject)
        For Each Con In ConnectionList
            Composites.Add(Con)
        Next
        Return SortConnectionsBasedOnGraphicalPosition(Composites)
    End Function
    ''' <summary>
    ''' Sort a group of connection objects based on their graphical position within the schematic
    ''' </summary>
    ''' <param name="InsertedItems">Group of connections to sort</param>
    ''' <returns>A list of sorted connections</returns>
    Public Shared Function SortConnectionsBasedOnGraphicalPosition(
        InsertedItems As List(Of VeltaNoObject)) As VeltaNoDictionary

        Dim Result As New VeltaNoDictionary
        ' A Nothing or empty input gives an empty dictionary.
        If InsertedItems Is Nothing OrElse InsertedItems.Count = 0 Then Return Result

        ' Sheets come from the root work object of the first item only, so all items are indexed
        ' against that one sheet list.
        Dim WO As VeltaNoWorkObject = InsertedItems(0).RootWorkObject
        Dim Sheets = WO.GetAllSheets(False)
        Dim SortedlIST As New SortedList(Of String, VeltaNoConnection)
        For Each Con In InsertedItems
            Dim ConObj As VeltaNoConnection = TryCast(Con, VeltaNoConnection)
            If ConObj IsNot Nothing Then
                ' The key joins the index of the top-left end with that of the opposite end, both
                ' taken relative to the connection's top-level element.
                Dim NewKey As String = ConObj.MostTopLeftPoint.Index(ConObj.TopLevelParentGraphicalElement) & ConObj.GetOtherConnectionPoint(CType(ConObj.MostTopLeftPoint, VeltaNoConnectionPoint)).Index(ConObj.TopLevelParentGraphicalElement)

                ' Prefixing the padded sheet index groups keys by sheet first. For example, with
                ' 12 sheets a connection on sheet index 3 gets keys starting with "03", which sort
                ' before "11".
                NewKey = GetSheetIndex(ConObj.TopLevelParentGraphicalObject, Sheets) & NewKey
                ' When two connections produce the same key, only the first is kept, so the result
                ' can hold fewer items than the input.
                If Not SortedlIST.ContainsKey(NewKey) Then SortedlIST.Add(NewKey, ConObj)
            End If
        Next

        ' SortedList compares the keys as strings, so the result follows textual key order.
        For Each KeyValue In SortedlIST
            Result.Add(KeyValue.Value, "")
        Next

        Return Result
    End Function
    ''' <summary>
    ''' Gets the Sheet index, to fit a certain formatting: Sting of 8 characters: Example ;00000003
    ''' </summary>
    Private Shared Function GetSheetIndex(CurrentSheet As VeltaNoGraphicalObject, AllSheets As List(Of VeltaNoObject)) As String
        ' The pad width is the digit count of the sheet total. For example, 12 sheets give width
        ' 2, so index 3 becomes "03", while 8 sheets give width 1 and "3".
        Dim SheetsCount = AllSheets.Count.ToString.Length
        Dim SheetIndex As Integer = AllSheets.IndexOf(CurrentSheet)
        ' A sheet missing from the list adds no prefix, so its key starts directly with the point
        ' indices.
        If SheetIndex = -1 Then Return ""

        Return SheetIndex.ToString.PadLeft(SheetsCount, "0"c)
    End Function

    ''' <summary>
    ''' Without an active UI there is nothing to show. Otherwise the explorer opens on the
    ''' equipotential class when one exists, and on the connection's own class when not.
    ''' </summary>
    Public Overrides Sub ExploreClass()
        'If the current class is not equipotential, then just explore the class of the current connection
        If Session.ActiveUI Is Nothing Then Exit Sub

        Select Case True
            Case EquipotentialClass Is Nothing
                Session.ActiveUI.ShowExplorer([Class])
            Case Else : Session.ActiveUI.ShowExplorer(EquipotentialClass)
        End Select
    End Sub
    ''' <summary>
    ''' Refuses every request after showing the message, so construction points of a connection
    ''' segment are never deleted through this path.
    ''' </summary>
    Public Overrides Function CanDeleteConstructionPoint(ChildConstructionPoint As VeltaNoConstructionPoint) As Boolean
        Session.ActiveUI.ShowMessage("You can't delete a connection point which belongs to a connection segment!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Return False
    End Function

    Public Overrides Function GetExportedObjects(GraphicalContext As VeltaNoDictionary,
            Optional AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)

        ' The caller's list is appended to and returned, and the helper methods below continue the
        ' same list.
        If AlreadyExportedObjects Is Nothing Then AlreadyExportedObjects = New List(Of VeltaNoExportedObject)

        ' A non-printable connection adds nothing but still returns the accumulated list.
        If Printable = False Then Return AlreadyExportedObjects

        'for the time being just draw a simple bended connection line
        Dim Points As New List(Of Drawing.Point)
        ' Exports only the two ends in top-level coordinates, which gives a single straight
        ' segment from Position to Point1.
        Points.Add(Position(TopLevelParentGraphicalElement, False, True, 0))
        Points.Add(Point1(TopLevelParentGraphicalElement, False, True, 0))

        Dim MyPen As Pen = ConnectionPen(1)
        Dim ExportedLineStyleType As VeltaNoDrawingObject.LineStyles = VeltaNoDrawingObject.LineStyles.Plain
        ' All three conditions must hold for the dotted style; otherwise the line stays plain.
        If IsExtrenalWire = True AndAlso ShowDottedWhenExternal AndAlso Session.ShowExternalWires Then
            ExportedLineStyleType = VeltaNoDrawingObject.LineStyles.Dotted
        End If
        Dim ExportedObject = New VeltaNoExportedPolyLineObject(Points, MyPen.Color, MyPen.Width, ExportedLineStyleType, False, False, Color.Transparent)
        AlreadyExportedObjects.Add(ExportedObject)

        ' The connection text, with its wipe-out, is appended after the line and before the wire
        ' text.
        AlreadyExportedObjects = GetExportedConnectionText(GraphicalContext, AlreadyExportedObjects)
        AlreadyExportedObjects = GetExportedWireText(GraphicalContext, AlreadyExportedObjects)

        Return AlreadyExportedObjects
    End Function

    Private Function GetExportedConnectionText(GraphicalContext As VeltaNoDictionary,
            Optional AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
        If AlreadyExportedObjects Is Nothing Then AlreadyExportedObjects = New List(Of VeltaNoExportedObject)
        ' Nothing is exported when there is no text, when its value is blank after trimming, or
        ' when the number is hidden.
        If ConnectionText Is Nothing Then Return AlreadyExportedObjects
        If ConnectionText.Value(True).Trim = "" Then Return AlreadyExportedObjects
        If HideConnectionNumber Then Return AlreadyExportedObjects

        ' The first context element is treated as the page, and its scale offsets the wipe-out
        ' path.
        Dim ContextPage As VeltaNoGraphicalElement = GraphicalContext.List(0)
        'Draw a wipout object above the text to be drawn so that the wire is no more visible
        Dim MyPath As New Drawing2D.GraphicsPath
        ' The text's displayed area is shifted 50 units left and widened by the crossing-loop
        ' spacing so that the mask covers a little wire beyond the text on both sides.
        Dim SourceRect = ConnectionText.DisplayedArea
        SourceRect.X -= 50        '(1/2 grid larger to the left and righ to be then sure not to have any wire passing through)
        SourceRect.Width += cstWireCrossingLoopSpacing
        MyPath.AddRectangle(SourceRect)

        ' The mask is rotated by the context angle plus the connection angle. It is placed at the
        ' connection's page position plus ConnectionTextPosition, without TextOffSet.
        Dim ContextAngle As Integer = GetCombinedAngles(GraphicalContext, False)
        Dim FinalAngle As Integer = ContextAngle + CInt(ConnectionAngle(False))
        Dim TestPoint As Point = Me(ContextPage, False, True, 0)
        TestPoint.Offset(New Point(ConnectionTextPosition.X, ConnectionTextPosition.Y))
        Dim OutputPath As Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(MyPath, 1, 1, FinalAngle, TestPoint, New Point(0, 0))
        OutputPath = GetPathOffSetted(OutputPath, 1 * ContextPage.Scale(1), New Point(0, 0))

        Dim MyPoints As New List(Of Point)
        ' PathPoints are singles and are rounded to integer points for the wipe-out object.
        For Each Pt As PointF In OutputPath.PathPoints
            MyPoints.Add(New Point(CInt(Pt.X), CInt(Pt.Y)))
        Next

        OutputPath.Dispose()
        ' The wipe-out is emitted only for offsets up to 50. Larger offsets move the text away
        ' from the spot the mask covers.
        If TextOffSet <= 50 Then AlreadyExportedObjects.Add(New VeltaNoExportedWipeOutObject(MyPoints))

        Dim ConnectionTextLocation As New Point
        ConnectionTextLocation.Offset(ConnectionTextPosition)

        ' The text uses the context angle plus TextAngle, not the connection angle used for the
        ' mask.
        Dim TextRotationAngle As Integer = ContextAngle + CInt(TextAngle)

        ' The offset (0, TextOffSet) is rotated with the text. For example, at rotation 0 and
        ' TextOffSet 40 the text sits 40 units along Y from the connection position, plus
        ' ConnectionTextPosition.
        Dim OffSet As Point = VeltaNoGraphicalElement.RotatePoint(New Point(0, TextOffSet), TextRotationAngle)
        Dim TextPosition As Point = Me(ContextPage, False, True, 0)
        TextPosition.Offset(OffSet)
        TextPosition.Offset(New Point(ConnectionTextPosition.X, ConnectionTextPosition.Y))

        Dim PointList As New List(Of Point)
        PointList.Add(TextPosition)

        ' The font size is passed in tenths as an integer, so a size of 2.5 becomes 25.
        AlreadyExportedObjects.Add(New VeltaNoExportedTextObject(PointList, ConnectionText.Value(True), ConnectionText.Font.Name,
                                             CInt(ConnectionText.FontSize * 10), TextRotationAngle, ConnectionText.Alignment,
                                             ConnectionText.Color, ConnectionText.Bold, ConnectionText.Italic,
                                             ConnectionText.Underlined, ConnectionText.Strikeout))

        Return AlreadyExportedObjects


    End Function
    Private Function GetExportedWireText(GraphicalContext As VeltaNoDictionary,
           Optional AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
        ' Wire text is exported only when the connection has associated wires, the text is
        ' non-blank, it lies under a cable representation block and cabling info is not hidden.
        If AssociatedWires(Nothing).Count = 0 Then Return AlreadyExportedObjects
        If WireText Is Nothing Then Return AlreadyExportedObjects
        If WireText.Value(True).Trim = "" Then Return AlreadyExportedObjects
        If UnderCableRepresentationBlock Is Nothing Then Return AlreadyExportedObjects
        If HideCablingInfo Then Return AlreadyExportedObjects

        Dim ContextPage As VeltaNoGraphicalElement = GraphicalContext.List(0)

        Dim ContextConnectionTextLocation As New Point
        ContextConnectionTextLocation.Offset(WireTextPosition)

        Dim ContextAngle As Integer = GetCombinedAngles(GraphicalContext, False)
        Dim TextRotationAngle As Integer = ContextAngle + CInt(TextAngle)

        ' Wire text uses a fixed offset of (0, 140) rotated by the text angle, then adds
        ' WireTextPosition.
        Dim OffSet As Point = VeltaNoGraphicalElement.RotatePoint(New Point(0, 140), TextRotationAngle)
        Dim ModdedPosition As Point = Me(ContextPage, False, True, 0)
        ModdedPosition = Me(ContextPage, False, True, 0)
        ModdedPosition.Offset(OffSet)
        ModdedPosition.Offset(New Point(WireTextPosition.X, WireTextPosition.Y))

        Dim PointList As New List(Of Point)
        PointList.Add(ModdedPosition)

        AlreadyExportedObjects.Add(New VeltaNoExportedTextObject(PointList, WireText.Value(True), WireText.Font.Name,
                                             CInt(WireText.FontSize * 10), TextRotationAngle, WireText.Alignment,
                                             WireText.Color, WireText.Bold, WireText.Italic,
                                             WireText.Underlined, WireText.Strikeout))

        Return AlreadyExportedObjects

    End Function

    ''' <summary>
    ''' Adds a new connection point to the curernt connection line
    ''' </summary>
    Public Sub AddConnectionPoint(ScaledMousePosition As Point) Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier.AddConnectionPoint

    End Sub

    ''' <summary>
    ''' Two connections are compatible when both are cable connections or neither is.
    ''' </summary>
    Public Function IsCompatibleWith(SourceConnection As VeltaNoConnection) As Boolean
        Select Case True
            Case IsCableConnection
                If SourceConnection.IsCableConnection Then Return True
            Case Else
                If Not SourceConnection.IsCableConnection Then Return True
        End Select

        Return False
    End Function


    Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, AbsoluteMousePosition As Point,
                    GraphicalDisplayGraphics As Graphics, ZoomRatio As Single, SelectedObjects As VeltaNoSelectedUIItemList,
                    Optional ConsiderScale As Boolean = True, Optional SurfaceTest As Boolean = False,
                    Optional SourceScale As Single = 1, Optional ShowEmptyAttributeNames As Boolean = False,
                    Optional SourcePosition As Point = Nothing, Optional MarginOffSet As Point = Nothing) As VeltaNoGraphicalElement


        Dim Context1 As VeltaNoGraphicalElement = CType(Context.List(0), VeltaNoGraphicalElement)
        ' A connection with no construction points can never be hit.
        If ConstructionPoints.Count = 0 Then Return Nothing
        ' Surface tests only hit connections that represent a cable.
        If SurfaceTest AndAlso RepresentedCable Is Nothing Then Return Nothing

        Dim Result As VeltaNoGraphicalElement = Nothing

        ' When this connection is the sole selection, its own connection points are tested first,
        ' so an end can be grabbed before the line is. On a hit, the ByRef Context is replaced by
        ' the extended one.
        If Not SurfaceTest AndAlso SelectedObjects IsNot Nothing AndAlso SelectedObjects.Count = 1 AndAlso SelectedObjects.ContainsVeltaNoObject(Me) Then
            For Each ConnP As VeltaNoConnectionPoint In ConnectionPoints.List
                Dim TempContext As New VeltaNoDictionary(Context)
                TempContext.Add(ConnP, "")
                Result = ConnP.HitTest(TempContext, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects,
                      ConsiderScale, SurfaceTest, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)
                If Result IsNot Nothing Then
                    Context = TempContext
                    Return Result
                End If
            Next
        End If

        'Check the workblocks first
        For Each WB As VeltaNoWorkBlock In ChildrenWorkBlocks.List
            ' Child work blocks are tested with SurfaceTest forced to True. A hit returns that
            ' block with the context extended by it.
            Dim TempContext As New VeltaNoDictionary(Context)
            TempContext.Add(WB, "")

            Result = WB.HitTest(TempContext, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects,
                      ConsiderScale, True, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)
            If Result IsNot Nothing Then
                Context = TempContext
                Return Result
            End If
        Next

        Dim ContextAngle As Integer = GetContextAngle(Context, False, False)
        Dim OffSet As Point = GetContextPosition(Context, False, 0)

        Dim ScaleX, ScaleY As Single
        'Normallt the scale should be zero at this level, unless we are in a cable, in which case the cable has a scale
        If ParentGraphicalElement IsNot Nothing And ConsiderScale Then
            ScaleX = ParentGraphicalElement.GetCombinedScalesEx(False) * ZoomRatio
            ScaleY = ParentGraphicalElement.GetCombinedScalesEx(True) * ZoomRatio
        Else
            ScaleX = ZoomRatio
            ScaleY = ZoomRatio
        End If

        ' The cached connection path is cloned so that scaling and translating it does not alter
        ' the cache.
        Dim MyPath As System.Drawing.Drawing2D.GraphicsPath = GetScaledAndTranslatedPath(CType(ConnectionPath(1).Clone, GraphicsPath), ScaleX, ScaleY, ContextAngle, OffSet, New Point(0, 0))
        MyPath = GetPathOffSetted(MyPath, ZoomRatio * Context1.Scale(1), MarginOffSet)

        Dim MyPen As Pen = CType(ConnectionPen(ZoomRatio).Clone, Pen)
        ' The pick pen is at least 10 wide, so a wire drawn 2 wide at the current zoom still gets
        ' a 10-unit hit band.
        If MyPen.Width < 10 Then MyPen.Width = 10
        If MyPath.IsOutlineVisible(AbsoluteMousePosition, MyPen, GraphicalDisplayGraphics) Then
            Result = Me
        End If
        ' The pen's round caps cover the wire's ends (Mono's outline test leaves them out).
        If Result Is Nothing AndAlso {MyPath.PathPoints.First, MyPath.PathPoints.Last}.Any(Function(EndPoint) Math.Sqrt((EndPoint.X - AbsoluteMousePosition.X) ^ 2 + (EndPoint.Y - AbsoluteMousePosition.Y) ^ 2) <= MyPen.Width / 2) Then Result = Me
        MyPen.Dispose()
        MyPath.Dispose()
        Return Result

    End Function

    Private Sub SetDefaultCoordinates()
        For Each Coord As VeltaNoProperty In Position.ExistingProperties.List
            If Coord.Name.Trim = "X" Then Coord.ForceValue("0")
            If Coord.Name.Trim = "Y" Then Coord.ForceValue("0")
        Next

        For Each Coord As VeltaNoProperty In Point1.ExistingProperties.List
            If Coord.Name.Trim = "X" Then Coord.ForceValue("3000")
            If Coord.Name.Trim = "Y" Then Coord.ForceValue("0")
        Next
    End Sub

    Public Overrides Sub Upgrade()
        ' When the first version check applies and loading is resolved, the primary line segment's
        ' colour and width move onto the connection. The segment is then deleted and the cached
        ' values reset.
        If ShouldUpgrade("1.2.21") AndAlso LoadResolved Then
            If PrimaryLineSegment IsNot Nothing Then
                Dim Color As VeltaNoPropertyDefinition = [Class]("Drawing color", True)
                If Color IsNot Nothing Then Color.SetValue(Me, PrimaryLineSegment.Class("Line color", True).GetValue(PrimaryLineSegment, True), True, False)
                Width = PrimaryLineSegment.LineWidth
                PrimaryLineSegment.DeleteFromLoad()
                ResetCashedValues(True)
            End If
        End If

        ' The base upgrade runs between the two local steps, after the segment migration and
        ' before the orthogonal conversion.
        MyBase.Upgrade()
        ' Converts a true/false Orthogonal value to the full/none constants. Any other value is
        ' left as it is.
        If LoadResolved AndAlso RootObject IsNot Nothing AndAlso RootObject.ShouldUpgrade("1.2.167") Then
            If ExistingProperties.ContainsKey("Orthogonal") Then
                Dim OrthogonalProperty = TryCast(ExistingProperties("Orthogonal", -1), VeltaNoProperty)
                If OrthogonalProperty IsNot Nothing Then
                    Dim VAlue As String = OrthogonalProperty.GetValue(Me, False)
                    Select Case True
                        Case VAlue = cstVeltaNoTRUE : OrthogonalProperty.SetValue(Me, cstOrthogonalFull, True, False)
                        Case VAlue = cstVeltaNoFALSE : OrthogonalProperty.SetValue(Me, cstOrthogonalNone, True, False)
                    End Select
                End If
            End If
        End If

    End Sub
End Class
