' Computes, draws and exports the dots and connecting lines of terminal bridges in a terminal
' strip list. IndexTerminal must run first for each terminal. It groups bridged junctions into
' families, kept in discovery order, and records one dot position per junction, shifted sideways
' when earlier families overlap. DrawBridges uses paths that are built from that dot map on first
' access and cached until Dispose clears them. GetExportedObjects reads the same map and families,
' but applies the context rotation, scale and position itself.
Imports System.Drawing.Drawing2D

Public Class VeltaNoBridgeRenderer
#Region "Private fields"
    Private _ParentTSHeader As VeltaNoTerminalStripListHeader
    ''' <summary>
    ''' Unzoomed dot position per indexed junction, filled only by IndexTerminal. A junction whose
    ''' base position is empty never gets an entry, and the path builder then leaves it out.
    ''' </summary>
    Private _JunctionDotMap As Dictionary(Of VeltaNoTerminalJunction, Point) = New Dictionary(Of VeltaNoTerminalJunction, Point)()
    ''' <summary>
    ''' Families in the order they were first met. GetOverlappingBridgeOffset relies on this order,
    ''' since a family is only compared with those added before it.
    ''' </summary>
    Private _BridgeFamilyCollection As List(Of VeltaNoDictionary) = New List(Of VeltaNoDictionary)()
    ''' <summary>
    ''' Stays Nothing until the path property is first read. Dispose sets it back to Nothing, so the
    ''' next read rebuilds it from the current dot map.
    ''' </summary>
    Private _BridgeFamilyGraphicsPathsCollection As Dictionary(Of VeltaNoDictionary, GraphicsPath) = Nothing
    Private _BridgeFamilyOffsets As Dictionary(Of VeltaNoDictionary, Integer) = New Dictionary(Of VeltaNoDictionary, Integer)()

#End Region

#Region "Public properties"
#End Region

#Region "Private properties"
    Private ReadOnly Property ParentTSHeader As VeltaNoTerminalStripListHeader
        Get
            Return _ParentTSHeader
        End Get
    End Property

    Private ReadOnly Property JunctionDotMap As Dictionary(Of VeltaNoTerminalJunction, Point)
        Get
            Return _JunctionDotMap
        End Get
    End Property

    Private ReadOnly Property BridgeFamilyCollection As List(Of VeltaNoDictionary)
        Get
            Return _BridgeFamilyCollection
        End Get
    End Property

    ''' <summary>
    ''' Builds one path per family, with a circle at every mapped junction and a straight line from
    ''' the first to the last mapped one. The result is built once and reused, so junctions indexed
    ''' afterwards appear only after Dispose resets the cache.
    ''' </summary>
    Private ReadOnly Property BridgeFamilyGraphicsPathsCollection(Optional ByVal CurrentScaleFactor As Single = 1) As Dictionary(Of VeltaNoDictionary, GraphicsPath)
        Get
            If _BridgeFamilyGraphicsPathsCollection Is Nothing Then
                _BridgeFamilyGraphicsPathsCollection = New Dictionary(Of VeltaNoDictionary, GraphicsPath)()
                ' VB division gives a fractional value that the Integer assignment rounds to even,
                ' so a diameter of 6 gives 3 and a diameter of 5 gives 2 (2.5 rounds to 2).
                Dim BridgeDotCircleRadius As Integer = ParentTSHeader.BridgeDotDiameter / 2
                Dim IndexDotRectangle As Rectangle = New Rectangle()
                IndexDotRectangle.Width = ParentTSHeader.BridgeDotDiameter
                IndexDotRectangle.Height = IndexDotRectangle.Width

                For Each Family As VeltaNoDictionary In BridgeFamilyCollection

                    Dim BridgeGP As GraphicsPath = New GraphicsPath()
                    Try
                        Dim BridgeStart As VeltaNoTerminalJunction = Nothing
                        Dim BridgeEnd As VeltaNoTerminalJunction = Nothing

                        For Each Txml As VeltaNoTerminalJunction In Family.List

                            If JunctionDotMap.ContainsKey(Txml) Then

                                If BridgeStart Is Nothing Then
                                    BridgeStart = Txml
                                End If

                                BridgeEnd = Txml
                                Dim JunctionDot As Point = JunctionDotMap(Txml)
                                ' Centers the square on the dot: a dot at (100, 40) with diameter
                                ' 6 gives the rectangle (97, 37, 6, 6).
                                IndexDotRectangle.X = JunctionDot.X - BridgeDotCircleRadius
                                IndexDotRectangle.Y = JunctionDot.Y - BridgeDotCircleRadius
                                BridgeGP.AddEllipse(IndexDotRectangle)
                            End If

                        Next

                        ' If no junction of the family was mapped, BridgeStart is still Nothing
                        ' and the dictionary lookup throws. The Catch then disposes the path and
                        ' the family gets no entry.
                        Dim pStart As Point = JunctionDotMap(BridgeStart)
                        Dim pEnd As Point = JunctionDotMap(BridgeEnd)
                        BridgeGP.AddLine(pStart, pEnd)

                        ' A family whose first and last dots coincide, such as one with a single
                        ' mapped junction, is dropped rather than drawn as a lone dot.
                        If Not pStart.Equals(pEnd) Then
                            _BridgeFamilyGraphicsPathsCollection.Add(Family, BridgeGP)
                        Else
                            BridgeGP.Dispose()
                        End If

                    Catch ex As Exception
                        BridgeGP.Dispose()
                    End Try

                Next
            End If

            Return _BridgeFamilyGraphicsPathsCollection
        End Get
    End Property

    Private ReadOnly Property BridgeFamilyOffsets As Dictionary(Of VeltaNoDictionary, Integer)
        Get
            Return _BridgeFamilyOffsets
        End Get
    End Property

#End Region

#Region "Public methods"
    ''' <summary>
    ''' Gives each new bridged junction of the terminal a dot position. This is the item's base
    ''' position for the junction's index, moved up by UnscaledItemOffSet and right by the family's
    ''' overlap level times the header's overlap spacing. Junctions already mapped keep their first
    ''' position.
    ''' </summary>
    Public Sub IndexTerminal(ByVal Terminal As VeltaNoTerminal, ByVal TerminalListItem As VeltaNoTerminalListItem, ByVal UnscaledItemOffSet As Integer)

        For Each CurrentJunction As VeltaNoTerminalJunction In Terminal.Junctions.List
            If Not JunctionDotMap.ContainsKey(CurrentJunction) Then
                Dim BridgeFamily As VeltaNoDictionary = GetBridgeFamily(CurrentJunction)

                If BridgeFamily IsNot Nothing Then
                    Dim DotPosition As Point = TerminalListItem.GetBridgeBasePosition(Terminal.Junctions.List.IndexOf(CurrentJunction))

                    If Not DotPosition.IsEmpty Then
                        DotPosition = New Point(DotPosition.X, DotPosition.Y - UnscaledItemOffSet)
                        Dim OverlappingOffset As Integer = GetOverlappingBridgeOffset(BridgeFamily)
                        ' With base (40, 120), item offset 20, overlap level 2 and spacing 5, the
                        ' dot becomes (50, 100).
                        DotPosition = New Point(DotPosition.X + OverlappingOffset * ParentTSHeader.BridgeOverlappingOffset, DotPosition.Y)
                        JunctionDotMap.Add(CurrentJunction, DotPosition)
                    End If

                End If

            End If


        Next

    End Sub

    ''' <summary>
    ''' Looks for the junction's ID in each known family's Signature and returns the first match.
    ''' Otherwise it builds the bridged junctions at the junction's level and appends them as a new
    ''' family. Unbridged or parentless junctions get Nothing, so IndexTerminal skips them.
    ''' </summary>
    Private Function GetBridgeFamily(ByVal Junction As VeltaNoTerminalJunction) As VeltaNoDictionary
        If Not Junction.IsBridged(True) Then
            Return Nothing
        End If

        If Junction.ParentTerminal Is Nothing Then
            Return Nothing
        End If

        For Each BridgeFamily As VeltaNoDictionary In BridgeFamilyCollection
            If BridgeFamily.Signature.Contains(Junction.ID) Then
                Return BridgeFamily
            End If
        Next

        Dim NewBridgeFamily As VeltaNoDictionary = Junction.GetBridgeFamily(Nothing).GetBridgedJunctionsForLevel(Junction.ParentTerminal.Junctions.List.IndexOf(Junction))
        BridgeFamilyCollection.Add(NewBridgeFamily)
        Return NewBridgeFamily
    End Function

    ''' <summary>
    ''' Draws every cached bridge path with the context's angle, position and scale and the given
    ''' zoom, filling it in the bridge color and then outlining it.
    ''' </summary>
    Public Sub DrawBridges(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, Optional ByVal DrawingAreaOffSet As Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        ' The first element of the context supplies the scale used for the margin offset below, so
        ' the context must not be empty.
        Dim ContextElement As VeltaNoGraphicalElement = Context.List.Item(0)

        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim ContextAngle As Integer = ParentTSHeader.GetContextAngle(Context, False, False)
        Dim ContextPosition As Point = ParentTSHeader.GetContextPosition(Context, False, 0)
        ContextPosition.Offset(SourcePosition)
        Dim Scales As Single
        ParentTSHeader.GetScaleFactors(Context, ZoomRatio, Scales, ConsiderScale)
        ' The drawing-area offset arrives in zoomed units and is divided back by the zoom, so an
        ' offset of (50, 30) at zoom 2 gives (25, 15).
        Dim TransOffsetX As Integer = DrawingAreaOffSet.X / ZoomRatio
        Dim TransOffsetY As Integer = DrawingAreaOffSet.Y / ZoomRatio
        Dim TransOffset As Point = New Point(TransOffsetX, TransOffsetY)

        For Each IGP As KeyValuePair(Of VeltaNoDictionary, GraphicsPath) In Me.BridgeFamilyGraphicsPathsCollection(1)
            ' Works on a copy so the cached, untransformed path stays intact for the next draw.
            Dim ClonedGP As GraphicsPath = IGP.Value.Clone
            Dim ScaledAndTranslatedGP As GraphicsPath = ParentTSHeader.GetScaledAndTranslatedPath(ClonedGP, Scales, ZoomRatio, ContextAngle, ContextPosition, TransOffset)
            ScaledAndTranslatedGP = ParentTSHeader.GetPathOffSetted(ScaledAndTranslatedGP, ZoomRatio * ContextElement.Scale(1), MarginOffSet)
            Dim TerminalStripLineBrush As SolidBrush = New SolidBrush(ParentTSHeader.BridgeLineColor)
            ' Filling turns each ellipse into a solid dot, and the outline pass then draws the
            ' connecting line, which has no area to fill.
            GraphicalDisplayGraphics.FillPath(TerminalStripLineBrush, ScaledAndTranslatedGP)
            TerminalStripLineBrush.Dispose()
            ' Pen width scales with zoom and is rounded by CInt; width 1 at zoom 2.5 gives 2,
            ' since 2.5 rounds to even.
            Dim TerminalStripLinePen As Pen = New Pen(ParentTSHeader.BridgeLineColor, CInt(ParentTSHeader.BridgeLineWidth * ZoomRatio))
            GraphicalDisplayGraphics.DrawPath(TerminalStripLinePen, ScaledAndTranslatedGP)
            TerminalStripLinePen.Dispose()
            ScaledAndTranslatedGP.Dispose()
        Next

    End Sub

    ''' <summary>
    ''' Releases the cached paths and resets the cache. The dot map and families are kept, so a
    ''' later draw rebuilds the paths from them.
    ''' </summary>
    Public Sub Dispose()

        If _BridgeFamilyGraphicsPathsCollection IsNot Nothing Then

            For Each IGP As KeyValuePair(Of VeltaNoDictionary, GraphicsPath) In _BridgeFamilyGraphicsPathsCollection
                IGP.Value.Dispose()
            Next

        End If

        _BridgeFamilyGraphicsPathsCollection = Nothing
    End Sub

    ''' <summary>
    ''' Two distinct, non-empty families overlap only when their first junctions sit at the same
    ''' index within their terminals and one family's start terminal lies strictly between the
    ''' other's start and end terminals. Terminals 2 to 6 and 4 to 8 overlap because 4 is inside (2,
    ''' 6). Families that start on the same terminal do not overlap.
    ''' </summary>
    Private Function BridgesOverlap(ByVal BridgeFamily1 As VeltaNoDictionary, ByVal BridgeFamily2 As VeltaNoDictionary) As Boolean
        If BridgeFamily1 Is BridgeFamily2 Then
            Return False
        End If

        If BridgeFamily1 Is Nothing OrElse BridgeFamily2 Is Nothing Then
            Return False
        End If

        If BridgeFamily1.Count = 0 OrElse BridgeFamily2.Count = 0 Then
            Return False
        End If

        Dim BridgeFamilyJunction1 As VeltaNoTerminalJunction = BridgeFamily1.List(0)
        Dim BridgeFamilyJunction2 As VeltaNoTerminalJunction = BridgeFamily2.List(0)

        If BridgeFamilyJunction1.ParentTerminal.Junctions.List.IndexOf(BridgeFamilyJunction1) <> BridgeFamilyJunction2.ParentTerminal.Junctions.List.IndexOf(BridgeFamilyJunction2) Then
            Return False
        End If

        ' Start and end are the strip positions of the terminals that own the family's first and
        ' last junctions, so the family list is taken to run in strip order.
        Dim TerminalStart1 As Integer = BridgeFamilyJunction1.ParentTerminalStrip.ChildrenTerminals.List.IndexOf(BridgeFamilyJunction1.ParentTerminal)
        Dim TerminalStart2 As Integer = BridgeFamilyJunction2.ParentTerminalStrip.ChildrenTerminals.List.IndexOf(BridgeFamilyJunction2.ParentTerminal)
        Dim BridgeFamilyJunctionEnd1 As VeltaNoTerminalJunction = BridgeFamily1.List(BridgeFamily1.Count - 1)
        Dim BridgeFamilyJunctionEnd2 As VeltaNoTerminalJunction = BridgeFamily2.List(BridgeFamily2.Count - 1)
        Dim TerminalEnd1 As Integer = BridgeFamilyJunctionEnd1.ParentTerminalStrip.ChildrenTerminals.List.IndexOf(BridgeFamilyJunctionEnd1.ParentTerminal)
        Dim TerminalEnd2 As Integer = BridgeFamilyJunctionEnd2.ParentTerminalStrip.ChildrenTerminals.List.IndexOf(BridgeFamilyJunctionEnd2.ParentTerminal)

        If TerminalStart1 > TerminalStart2 AndAlso TerminalStart1 < TerminalEnd2 Then
            Return True
        ElseIf TerminalStart2 > TerminalStart1 AndAlso TerminalStart2 < TerminalEnd1 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Assigns overlap levels greedily in collection order. Only families added before this one are
    ''' checked, each overlapping family's level is computed recursively, and the level rises by one
    ''' whenever it equals the current value. With A first, B overlapping A, and C overlapping both,
    ''' A gets 0 and B gets 1. C gets 2, because A's 0 lifts it to 1 and then B's 1 lifts it to 2.
    ''' </summary>
    Private Function GetOverlappingBridgeOffset(ByVal BridgeFamily As VeltaNoDictionary) As Integer
        Dim OverlappingOffset As Integer = 0

        For Each FamilyCandidate As VeltaNoDictionary In BridgeFamilyCollection
            If FamilyCandidate Is BridgeFamily Then
                Return OverlappingOffset
            End If

            If BridgesOverlap(BridgeFamily, FamilyCandidate) Then
                Dim CandidateOffset As Integer = GetOverlappingBridgeOffset(FamilyCandidate)

                If CandidateOffset = OverlappingOffset Then
                    OverlappingOffset += 1
                End If

            End If

        Next

        Return OverlappingOffset
    End Function

    ''' <summary>
    ''' Every junction of every family must already have a dot. A missing one throws, and the Catch
    ''' then skips the rest of that family and continues with the next one.
    ''' </summary>
    Public Function GetExportedObjects(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
        ' When the caller passes a list, objects are appended to it and the same list is returned;
        ' otherwise a new list is started.
        If AlreadyExportedObjects Is Nothing Then
            AlreadyExportedObjects = New List(Of VeltaNoExportedObject)()
        End If

        Try
            ' Dot radius in context units: diameter 6 at context scale 1.5 gives 4.5, which the
            ' Integer assignment rounds to 4.
            Dim BridgeDotCircleRadius As Integer = ParentTSHeader.BridgeDotDiameter / 2 * ParentTSHeader.GetContextScale(GraphicalContext, False)
            Dim IndexDotRectangle As Rectangle = New Rectangle()
            IndexDotRectangle.Width = ParentTSHeader.BridgeDotDiameter
            IndexDotRectangle.Height = IndexDotRectangle.Width

            For Each Family As VeltaNoDictionary In BridgeFamilyCollection
                Try
                Dim BridgeGP As GraphicsPath = New GraphicsPath()

                ' Unlike the drawn paths, export emits a dot for every junction in family order,
                ' not only for the mapped ones. The line below joins the family's first and last
                ' junctions.
                For Each Txml As VeltaNoTerminalJunction In Family.List
                    Dim JunctionDot As Point = JunctionDotMap.Item(Txml)
                    ' Each point is rotated by the context angle, then multiplied by the context
                    ' scale, then moved by the context position. A rotated point (10, 5) at scale
                    ' 2 and position (100, 100) ends at (120, 110).
                    JunctionDot = VeltaNoGraphicalElement.RotatePoint(JunctionDot, ParentTSHeader.GetContextAngle(GraphicalContext, False, False))
                    Dim JunctionDotScaled As Point = New Point(JunctionDot.X * ParentTSHeader.GetContextScale(GraphicalContext, False), JunctionDot.Y * ParentTSHeader.GetContextScale(GraphicalContext, False))
                    JunctionDotScaled.Offset(ParentTSHeader.GetContextPosition(GraphicalContext, False, 0))
                    Dim CircleCoordinatesList As List(Of Point) = New List(Of Point)()
                    CircleCoordinatesList.Add(JunctionDotScaled)

                    ' Objects added here stay in the list even when a later junction of the same
                    ' family throws, so a partly exported family keeps its earlier dots.
                    AlreadyExportedObjects.Add(New VeltaNoExportedCircleObject(CircleCoordinatesList, BridgeDotCircleRadius, ParentTSHeader.BridgeLineColor, 1, VeltaNoDrawingObject.LineStyles.Plain, True, Color.White))
                Next

                Dim pStart0 As VeltaNoTerminalJunction = Family.List(0)
                Dim pEnd0 As VeltaNoTerminalJunction = Family.List(Family.Count - 1)
                Dim pStart As Point = JunctionDotMap.Item(pStart0)
                pStart = VeltaNoGraphicalElement.RotatePoint(pStart, ParentTSHeader.GetContextAngle(GraphicalContext, False, False))
                Dim pStartScale As Point = New Point(pStart.X * ParentTSHeader.GetContextScale(GraphicalContext, False), pStart.Y * ParentTSHeader.GetContextScale(GraphicalContext, False))
                pStartScale.Offset(ParentTSHeader.GetContextPosition(GraphicalContext, False, 0))
                Dim pEnd As Point = JunctionDotMap.Item(pEnd0)
                pEnd = VeltaNoGraphicalElement.RotatePoint(pEnd, ParentTSHeader.GetContextAngle(GraphicalContext, False, False))
                Dim pEndScale As Point = New Point(pEnd.X * ParentTSHeader.GetContextScale(GraphicalContext, False), pEnd.Y * ParentTSHeader.GetContextScale(GraphicalContext, False))
                pEndScale.Offset(ParentTSHeader.GetContextPosition(GraphicalContext, False, 0))
                Dim PolyLineCoordinatesList As List(Of Point) = New List(Of Point)()
                PolyLineCoordinatesList.Add(pStartScale)
                PolyLineCoordinatesList.Add(pEndScale)
                AlreadyExportedObjects.Add(New VeltaNoExportedPolyLineObject(PolyLineCoordinatesList, ParentTSHeader.BridgeLineColor, CInt(ParentTSHeader.BridgeLineWidth * ParentTSHeader.GetContextScale(GraphicalContext, False)), VeltaNoDrawingObject.LineStyles.Plain, False, False, Color.White))
                Catch ex As Exception
                End Try
            Next

        Catch ex As Exception
        End Try

        Return AlreadyExportedObjects
    End Function

#End Region

#Region "Private methods"
#End Region

#Region "Construction/Destruction"
    ''' <summary>
    ''' All sizes, colors, spacing and context transforms are read from this header at the time of
    ''' each call.
    ''' </summary>
    Sub New(ByVal ParentTSHeader As VeltaNoTerminalStripListHeader)
        _ParentTSHeader = ParentTSHeader
    End Sub
#End Region
End Class
