''' <summary>
''' Block generation for PLC modules and IO cards: channel symbols (VeltaNoGraphicalIO) placed around
''' a header block, IO assignment and the rungs drawn from the channels.
''' </summary>
Partial Public Class VeltaNoWorkBlock

    ''' <summary>Length of a generated rung, in grid steps.</summary>
    Private Const cstRungLengthInGridSteps As Integer = 10

    ''' <summary>
    ''' Gap left between generated channel symbols, in grid steps (class property "Channel auto
    ''' creation spacing"; 2 when the block has none).
    ''' </summary>
    Public ReadOnly Property ChannelAutoCreationSpacing As Integer
        Get
            Dim Definition As VeltaNoPropertyDefinition = Me.Class("Channel auto creation spacing", True)
            If Definition Is Nothing Then Return 2
            Dim Spacing As Integer
            If Integer.TryParse(Definition.GetValue(Me, True).Trim, Spacing) Then Return Spacing
            Return 2
        End Get
    End Property

    ''' <summary>
    ''' Smallest Y, relative to the block, of its connection points (Y grows upward in block
    ''' coordinates, so this is the bottom-most one); 0 without connection points.
    ''' </summary>
    Public Function GetMostBottomConnectionPointPosition() As Integer
        Dim Found As Boolean = False
        Dim Result As Integer = 0
        For Each CurrentConnectionPoint As VeltaNoConnectionPoint In AllSubConnectionPoints.List
            Dim Y As Integer = CurrentConnectionPoint.Position(Me, False, True, 0).Y
            If Not Found OrElse Y < Result Then Result = Y
            Found = True
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Largest X, relative to the block, of its connection points; 0 without connection points.
    ''' </summary>
    Public Function GetFarthestRightConnectionPointPosition() As Integer
        Dim Found As Boolean = False
        Dim Result As Integer = 0
        For Each CurrentConnectionPoint As VeltaNoConnectionPoint In AllSubConnectionPoints.List
            Dim X As Integer = CurrentConnectionPoint.Position(Me, False, True, 0).X
            If Not Found OrElse X > Result Then Result = X
            Found = True
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Adds one channel symbol per channel (connection port group) of Channels around the block, at
    ''' the places VeltaNoBlockgeneratorSpacingCalculator gives. The symbol is the library block of
    ''' the channel's type class; its labels and connection point group follow the channel. With
    ''' MapChannels, each symbol's points also represent the channel's ports.
    ''' </summary>
    Public Sub AddChannelsToWorkBlock(ByVal Channels As VeltaNoDictionary, ByVal MapChannels As Boolean)
        If Channels Is Nothing OrElse Channels.Count = 0 Then Exit Sub
        Dim CurrentLibrary As VeltaNoLibrary = Session.CurrentLibrary
        If CurrentLibrary Is Nothing Then Exit Sub

        Dim SpacingCalculator As New VeltaNoBlockgeneratorSpacingCalculator(Me, CurrentLibrary.SymbolStandard)
        For Each Channel As VeltaNoConnectionPortGroup In Channels.List
            If Channel.TypeClass Is Nothing Then Continue For
            Dim ChannelSymbol As VeltaNoGraphicalIO = TryCast(CurrentLibrary.GetGraphicalObjectForClass(Channel.TypeClass), VeltaNoGraphicalIO)
            If ChannelSymbol Is Nothing Then Continue For

            ChannelSymbol.InternalCopy()
            Dim PastedObjects As List(Of VeltaNoObject) = Paste(True, True, False, Nothing)
            If PastedObjects Is Nothing OrElse PastedObjects.Count = 0 Then Continue For
            Dim NewChannelBlock As VeltaNoGraphicalIO = TryCast(PastedObjects(0), VeltaNoGraphicalIO)
            If NewChannelBlock Is Nothing Then Continue For

            NewChannelBlock.StoredPosition = SpacingCalculator.GetNextPositionForChannel(NewChannelBlock, Channel.TypeClass)
            NewChannelBlock.MatchWithAssociatedIO(Channel)

            If MapChannels Then MapChannelBlock(NewChannelBlock, Channel)
        Next
        ResetCashedValues(True)
    End Sub

    ''' <summary>
    ''' Links the connection point group of ChannelBlock with Channel, and its connection points, in
    ''' order, with the channel ports no point represents yet.
    ''' </summary>
    Private Sub MapChannelBlock(ByVal ChannelBlock As VeltaNoGraphicalIO, ByVal Channel As VeltaNoConnectionPortGroup)
        Dim ChannelGroup As VeltaNoConnectionPointGroup = ChannelBlock.IOConnectionPointGroup
        If ChannelGroup Is Nothing Then
            For Each Group As VeltaNoConnectionPointGroup In ChannelBlock.ConnectionPointGroups.List
                ChannelGroup = Group
                Exit For
            Next
        End If
        If ChannelGroup Is Nothing Then Exit Sub
        If ChannelGroup.RepresentedConnectionPortGroup Is Nothing Then ChannelGroup.LinkWith(Channel, "Represents", Nothing, True)

        Dim FreePorts As New List(Of VeltaNoConnectionPort)
        For Each Port As VeltaNoConnectionPort In Channel.GroupedConnectionPorts.List
            If Port.LinkedConnectionPoint Is Nothing Then FreePorts.Add(Port)
        Next
        Dim PortIndex As Integer = 0
        For Each ChannelPoint As VeltaNoConnectionPoint In ChannelBlock.AllSubConnectionPoints.List
            If PortIndex >= FreePorts.Count Then Exit For
            If ChannelPoint.RepresentedConnectionPort IsNot Nothing Then Continue For
            ChannelPoint.LinkWithConnectionPort(Nothing, FreePorts(PortIndex), False)
            PortIndex += 1
        Next
        ChannelBlock.ResetCashedValues(True)
    End Sub

    ''' <summary>
    ''' Assigns IOs to the channels of the represented module (the user picks them when IOsToAssociate
    ''' is Nothing), then draws a rung from every assigned channel symbol of the block.
    ''' </summary>
    Public Sub AssignIOsToModule(ByVal CurrentLibrary As VeltaNoLibrary, ByVal IOsToAssociate As VeltaNoDictionary)
        If Session.GetViewerStatusForFunctionCall("AssignIOsToModule", False, 1) > -1 Then Exit Sub
        If CurrentLibrary Is Nothing Then Exit Sub
        If RepresentedWorkObject Is Nothing Then Exit Sub
        If Not RepresentedWorkObject.AssignExistingIOs(IOsToAssociate) Then Exit Sub

        Dim DefaultConnection As VeltaNoConnection = CurrentLibrary.DefaultConnection
        If DefaultConnection Is Nothing Then Exit Sub
        Dim DefaultTerminalSymbol As VeltaNoGraphicalTerminalJunction = CurrentLibrary.DefaultTerminalSymbol

        For Each ChannelBlock As VeltaNoGraphicalIO In GetChannelBlocks()
            Dim Channel As VeltaNoPLCIO = ChannelBlock.RepresentedChannel
            ' Channels left without an IO (empty description) get no rung.
            If Channel Is Nothing OrElse Channel(True).Trim = "" Then Continue For
            GenerateRungForConnectionPoint(ChannelBlock.IOConnectionPointGroup.GetHighestConnectionPoint(), DefaultConnection, DefaultTerminalSymbol)
        Next
    End Sub

    ''' <summary>
    ''' Draws a rung from each common (feed or return) channel symbol of the block.
    ''' </summary>
    Public Sub AutoInsertCommons(ByVal CurrentLibrary As VeltaNoLibrary)
        If CurrentLibrary Is Nothing Then Exit Sub
        Dim DefaultConnection As VeltaNoConnection = CurrentLibrary.DefaultConnection
        If DefaultConnection Is Nothing Then Exit Sub
        Dim DefaultTerminalSymbol As VeltaNoGraphicalTerminalJunction = CurrentLibrary.DefaultTerminalSymbol

        ' Commons are no "PLC IO" channels: every connection point group of the channel symbols is looked at.
        For Each ChannelBlock As VeltaNoGraphicalIO In ChildrenWorkBlocks.List.OfType(Of VeltaNoGraphicalIO)().ToList()
            For Each ChannelGroup As VeltaNoConnectionPointGroup In ChannelBlock.ConnectionPointGroups.List
                If ChannelGroup.Class Is Nothing Then Continue For
                If ChannelGroup.Class.IsSubClassOf("Feed common", True) OrElse ChannelGroup.Class.IsSubClassOf("Return common", True) Then
                    GenerateRungForConnectionPoint(ChannelGroup.GetHighestConnectionPoint(), DefaultConnection, DefaultTerminalSymbol)
                End If
            Next
        Next
    End Sub

    Private Function GetChannelBlocks() As List(Of VeltaNoGraphicalIO)
        Dim Result As New List(Of VeltaNoGraphicalIO)
        For Each ChildBlock As VeltaNoWorkBlock In ChildrenWorkBlocks.List
            Dim ChannelBlock As VeltaNoGraphicalIO = TryCast(ChildBlock, VeltaNoGraphicalIO)
            If ChannelBlock IsNot Nothing AndAlso ChannelBlock.IOConnectionPointGroup IsNot Nothing Then Result.Add(ChannelBlock)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Draws a rung from SourceConnectionPoint, straight out of the block on the side the point
    ''' is on: a copy of DefaultConnection, a copy of DefaultTerminalSymbol in its middle when the
    ''' channel requires terminals, and a copy of the channel's connected-to object at its end.
    ''' </summary>
    Public Sub GenerateRungForConnectionPoint(ByVal SourceConnectionPoint As VeltaNoConnectionPoint, ByVal DefaultConnection As VeltaNoConnection, Optional ByVal DefaultTerminalSymbol As VeltaNoGraphicalTerminalJunction = Nothing)
        If SourceConnectionPoint Is Nothing OrElse DefaultConnection Is Nothing Then Exit Sub
        Dim TopLevelObject As VeltaNoGraphicalObject = TopLevelParentGraphicalObject
        If TopLevelObject Is Nothing OrElse Environment(True) Is Nothing Then Exit Sub

        Dim RungStart As Point = SourceConnectionPoint.DisplayedPosition(TopLevelObject, False, True, 0)
        Dim Direction As Point = GetOutwardDirection(TopLevelObject, RungStart)
        Dim RungLength As Integer = cstRungLengthInGridSteps * Environment(True).GridStep
        Dim RungEnd As New Point(RungStart.X + Direction.X * RungLength, RungStart.Y + Direction.Y * RungLength)

        DefaultConnection.InternalCopy()
        Dim PastedObjects As List(Of VeltaNoObject) = TopLevelObject.Paste(False, True, False)
        If PastedObjects Is Nothing OrElse PastedObjects.Count = 0 Then Exit Sub
        Dim Rung As VeltaNoConnection = TryCast(PastedObjects(0), VeltaNoConnection)
        If Rung Is Nothing Then Exit Sub
        Rung.SetPosition(RungStart)
        Rung.SetPoint1Position(TopLevelObject, RungEnd)

        Dim Channel As VeltaNoPLCIO = Nothing
        If SourceConnectionPoint.AssociatedConnectionPointGroup IsNot Nothing Then Channel = TryCast(SourceConnectionPoint.AssociatedConnectionPointGroup.RepresentedConnectionPortGroup, VeltaNoPLCIO)

        If DefaultTerminalSymbol IsNot Nothing AndAlso (Channel Is Nothing OrElse Channel.RequiresTerminals) Then
            PlaceCopyOn(TopLevelObject, DefaultTerminalSymbol, New Point((RungStart.X + RungEnd.X) \ 2, (RungStart.Y + RungEnd.Y) \ 2))
        End If
        If Channel IsNot Nothing AndAlso Channel.ConnectedTo IsNot Nothing Then
            PlaceCopyOn(TopLevelObject, Channel.ConnectedTo, RungEnd)
        End If

        TopLevelObject.ResetCashedValues(True)
    End Sub

    Private Shared Sub PlaceCopyOn(ByVal TopLevelObject As VeltaNoGraphicalObject, ByVal SourceObject As VeltaNoGraphicalObject, ByVal NewPosition As Point)
        SourceObject.InternalCopy()
        Dim PastedObjects As List(Of VeltaNoObject) = TopLevelObject.Paste(False, True, False)
        If PastedObjects Is Nothing OrElse PastedObjects.Count = 0 Then Exit Sub
        Dim NewObject As VeltaNoGraphicalObject = TryCast(PastedObjects(0), VeltaNoGraphicalObject)
        If NewObject IsNot Nothing Then NewObject.SetPosition(NewPosition)
    End Sub

    ''' <summary>
    ''' Unit step leaving the block through the side nearest to SourcePosition (coordinates of
    ''' TopLevelObject).
    ''' </summary>
    Private Function GetOutwardDirection(ByVal TopLevelObject As VeltaNoGraphicalObject, ByVal SourcePosition As Point) As Point
        Dim BlockOrigin As Point = DisplayedPosition(TopLevelObject, False, True, 0)
        Dim Area As Rectangle = DisplayedArea
        Area.Offset(BlockOrigin)
        Dim ToLeft As Integer = Math.Abs(SourcePosition.X - Area.Left)
        Dim ToRight As Integer = Math.Abs(Area.Right - SourcePosition.X)
        Dim ToTop As Integer = Math.Abs(SourcePosition.Y - Area.Top)
        Dim ToBottom As Integer = Math.Abs(Area.Bottom - SourcePosition.Y)
        Dim Nearest As Integer = Math.Min(Math.Min(ToLeft, ToRight), Math.Min(ToTop, ToBottom))
        Select Case Nearest
            Case ToLeft : Return New Point(-1, 0)
            Case ToRight : Return New Point(1, 0)
            Case ToTop : Return New Point(0, -1)
            Case Else : Return New Point(0, 1)
        End Select
    End Function

End Class
