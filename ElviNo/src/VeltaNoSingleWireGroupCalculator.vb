''' <summary>
''' Splits the wires of one connection subgroup into single-wire branches, one
''' VeltaNoNetBranchConnectionGroup per branch between the ports it links. All work happens in the
''' constructor, and NetBranchConnectionGroups is the only public result.
''' </summary>
Public Class VeltaNoSingleWireGroupCalculator

    Sub New(ByVal ConnectionSubGroup As VeltaNoConnectionSubGroup, Optional ByVal PortsToConnect As VeltaNoDictionary = Nothing)

        If ConnectionSubGroup Is Nothing OrElse ConnectionSubGroup.Connections.Count = 0 Then Exit Sub
        ' Stored before SetPortsToConnect because both its port discovery and
        ' CleanUnconnectedPortsToConnect filter by ConnectionSubGroup.
        _ConnectionSubGroup = ConnectionSubGroup
        SetPortsToConnect(PortsToConnect)
        ' Fewer than two ports cannot form a branch, so NetBranchConnectionGroups stays empty.
        If Me.PortsToConnect.Count < 2 Then Exit Sub
        ' The sorted result replaces the dictionary, so ports are scanned in graphical order and
        ' the first still-unconnected port in that order starts each new branch.
        _PortsToConnect = VeltaNoConnectionPort.GetListOfSortedConnectionPortsByGraphicalPosition(Me.PortsToConnect)

        CalculateSingleWireGroups()

    End Sub

    Private _ConnectionSubGroup As VeltaNoConnectionSubGroup

    Private ReadOnly Property ConnectionSubGroup As VeltaNoConnectionSubGroup
        Get
            Return _ConnectionSubGroup
        End Get
    End Property

    Private _NetBranchConnectionGroups As New List(Of VeltaNoNetBranchConnectionGroup)
    Public ReadOnly Property NetBranchConnectionGroups As List(Of VeltaNoNetBranchConnectionGroup)
        Get
            Return _NetBranchConnectionGroups
        End Get
    End Property

    Private _PortsToConnect As New VeltaNoDictionary
    Private ReadOnly Property PortsToConnect As VeltaNoDictionary
        Get
            Return _PortsToConnect
        End Get
    End Property

    Private _ConnectedPorts As New VeltaNoDictionary
    Private ReadOnly Property ConnectedPorts As VeltaNoDictionary
        Get
            Return _ConnectedPorts
        End Get
    End Property

    Private _ProcessedPorts As New VeltaNoDictionary
    Private ReadOnly Property ProcessedPorts As VeltaNoDictionary
        Get
            Return _ProcessedPorts
        End Get
    End Property

    Private _BridgeFamilies As New List(Of VeltaNoBridgeFamily)
    Private ReadOnly Property BridgeFamilies As List(Of VeltaNoBridgeFamily)
        Get
            Return _BridgeFamilies
        End Get
    End Property


    ''' <summary>
    ''' Builds branches one at a time. Each pass scans the ports in order and starts a walk from the
    ''' first port that is not yet in ConnectedPorts and has a wire end in this subgroup. It stops
    ''' the scan as soon as one walk reaches another port. Exit For restarts the scan, so the next
    ''' pass sees the ConnectedPorts that AddToNetBranchConnectionGroups just recomputed.
    ''' </summary>
    Private Sub CalculateSingleWireGroups()

        If PortsToConnect.Count < 2 Then Exit Sub
        Try

            ' get Connected Groups for each conenction point of the Ports To Connect
            ' save the connection point of the ports that are connected so
            ' the next call to GetConnectedConnectionPoint() will not connect them again
            ' do that until all conenctions have been made
            Dim PreviousNetBranchConnectionGroupCount As Integer
            While True

                PreviousNetBranchConnectionGroupCount = Me.NetBranchConnectionGroups.Count
                For Each ConnectionPort As VeltaNoConnectionPort In PortsToConnect.List

                    If Me.ConnectedPorts.ContainsKey(ConnectionPort.ID) Then Continue For

                    Dim NetBranchConnectionGroup As New VeltaNoDictionary
                    Dim ConnectionPoint As VeltaNoConnectionPoint
                    ConnectionPoint = GetConnectedConnectionConnectionPoint(ConnectionPort)
                    If ConnectionPoint Is Nothing Then Continue For
                    Dim ReachedConnectionPort As VeltaNoConnectionPort
                    ReachedConnectionPort = _
                        ConnectionPoint.GetGroupedConnectionsForSingleWire(Me, ConnectionPort, Me.ConnectionSubGroup, Nothing, Nothing, NetBranchConnectionGroup, False)
                    If ReachedConnectionPort Is Nothing Then Continue For

                    AddToNetBranchConnectionGroups(New VeltaNoNetBranchConnectionGroup(NetBranchConnectionGroup))
                    Exit For

                Next

                ' The first test compares counts only, and ConnectedPorts can also hold
                ' bridge-family ports accepted by IsPortValid. The second test ends the loop when
                ' a whole pass found no new branch.
                If Me.PortsToConnect.Count = Me.ConnectedPorts.Count Then Exit While
                If Me.NetBranchConnectionGroups.Count = PreviousNetBranchConnectionGroupCount Then Exit While

            End While
            ' Runs once after all branches exist. Any exception inside the Try ends the work,
            ' keeping the groups already added and skipping this cleanup.
            CleanBridgedPortsV2()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Records the group, then marks its valid extremities as processed and recomputes
    ''' ConnectedPorts so the next scan skips them.
    ''' </summary>
    Private Sub AddToNetBranchConnectionGroups(ByVal NetBranchConnectionGroup As VeltaNoNetBranchConnectionGroup)

        Me.NetBranchConnectionGroups.Add(NetBranchConnectionGroup)
        For Each ConnectionPort As VeltaNoConnectionPort In NetBranchConnectionGroup.ConnectedExtremities.List
            If IsPortValid(ConnectionPort) Then Me.ProcessedPorts.Add(ConnectionPort, "")
        Next

        UpdateConnectedPorts()

    End Sub

    ''' <summary>
    ''' ConnectedPorts grows as one cluster: the first group with valid extremities seeds it, and
    ''' later groups join only if one of their valid extremities is already present. A single pass
    ''' follows list order. With groups A(p1,p2), B(p3,p4), C(p2,p3), it adds p1 and p2 from A,
    ''' skips B, then adds p3 from C. B's p4 joins on the next call, which follows every new group.
    ''' </summary>
    Private Sub UpdateConnectedPorts()

        For Each NetBranchConnectionGroup In Me.NetBranchConnectionGroups
            ' if NetBranchConnectionGroup has a port allready saved in ConnectedPorts, then add each of the 'validated' ports of its NetBranchConnectionGroup to the ConnectedPorts
            If Me.ConnectedPorts.Count = 0 Then
                ' add each of the 'validated' ports of its NetBranchConnectionGroup to the ConnectedPorts
                For Each ConnectionPort As VeltaNoConnectionPort In NetBranchConnectionGroup.ConnectedExtremities.List
                    If IsPortValid(ConnectionPort) Then Me.ConnectedPorts.Add(ConnectionPort, "")
                Next
            Else
                Dim Found As Boolean = False
                For Each ConnectionPort As VeltaNoConnectionPort In NetBranchConnectionGroup.ConnectedExtremities.List
                    If IsPortValid(ConnectionPort) AndAlso Me.ConnectedPorts.ContainsKey(ConnectionPort.ID) Then
                        Found = True
                        Exit For
                    End If
                Next
                If Found Then
                    For Each ConnectionPort As VeltaNoConnectionPort In NetBranchConnectionGroup.ConnectedExtremities.List
                        If IsPortValid(ConnectionPort) Then Me.ConnectedPorts.Add(ConnectionPort, "")
                    Next
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Finds the wire end lying on the port. It looks up the top-level parent's table of connection
    ''' points grouped by position, first rebuilding that table from all its points if the port's
    ''' position is absent. It then returns the first point there whose parent connection belongs to
    ''' this subgroup. Returns Nothing for a null port, a port with no linked point, or a position
    ''' with no wire of this subgroup.
    ''' </summary>
    Public Function GetConnectedConnectionConnectionPoint(ByVal PortToConnect As VeltaNoConnectionPort) As VeltaNoConnectionPoint

        If PortToConnect Is Nothing Then Return Nothing
        Dim DefaultConnectionPoint As VeltaNoConnectionPoint = PortToConnect.LinkedConnectionPoint
        If DefaultConnectionPoint Is Nothing Then Return Nothing

        If Not DefaultConnectionPoint.TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(DefaultConnectionPoint.Index(DefaultConnectionPoint.TopLevelParentGraphicalObject)) Then
            DefaultConnectionPoint.TopLevelParentGraphicalObject.ListConnectionPointsByPosition(DefaultConnectionPoint.TopLevelParentGraphicalObject.ListAllConnectionPoints(Nothing))
        End If

        Dim ConnectionPointPosition As VeltaNoDictionary _
            = DefaultConnectionPoint.TopLevelParentGraphicalObject.ConnectionPointPositionList.Item(DefaultConnectionPoint.Index(DefaultConnectionPoint.TopLevelParentGraphicalElement))
        For Each FoundConnectionPoint As VeltaNoConnectionPoint In ConnectionPointPosition.List
            If Not FoundConnectionPoint.ParentConnectionObject Is Nothing AndAlso Me.ConnectionSubGroup.Connections.Contains(FoundConnectionPoint.ParentConnectionObject) Then
                Return FoundConnectionPoint
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' True only when a single existing group has both ports among its extremities. A link running
    ''' through two groups that share a port is not detected.
    ''' </summary>
    Public Function ArePortsAlreadyConnected(StartingPort As VeltaNoConnectionPort,
                                             ReachedPort As VeltaNoConnectionPort) As Boolean

        For Each NetBranchConnectionGroup As VeltaNoNetBranchConnectionGroup In Me.NetBranchConnectionGroups
            If _
                NetBranchConnectionGroup.ConnectedExtremities.ContainsKey(StartingPort.ID) AndAlso _
                NetBranchConnectionGroup.ConnectedExtremities.ContainsKey(ReachedPort.ID) _
                Then Return True
        Next
        Return False

    End Function

    ''' <summary>
    ''' A port counts when it is one of the ports to connect, or when GetBridgeFamilyForJunction
    ''' finds its terminal junction in a cached bridge family.
    ''' </summary>
    Public Function IsPortValid(ByVal ConnectionPort As VeltaNoConnectionPort) As Boolean

        If ConnectionPort Is Nothing Then Return False
        If PortsToConnect.ContainsKey(ConnectionPort.ID) Then Return True

        If GetBridgeFamilyForJunction(ConnectionPort.ParentTerminalJunction) IsNot Nothing Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Given ports are only reduced by RemoveOverlappingConnectedConnectionPort. Without them,
    ''' ports are discovered from the first connection of the subgroup that has connected
    ''' work-object ports: its first port plus every port reached from it through connections,
    ''' reduced the same way. Either way, ports with no wire end of this subgroup at their position
    ''' are then dropped.
    ''' </summary>
    Private Sub SetPortsToConnect(ByVal PortsToConnect As VeltaNoDictionary)

        If PortsToConnect IsNot Nothing = True Then
            _PortsToConnect = VeltaNoConnectionSubGroup.RemoveOverlappingConnectedConnectionPort(PortsToConnect)
        Else

            ' find a connected port, so we can set "rootName" connectionTypes for the connections
            For Each Connection As VeltaNoConnection In ConnectionSubGroup.Connections
                ' If no connection yields a port, _PortsToConnect keeps its empty initial
                ' dictionary and the constructor stops at its count check.
                Dim Ports As VeltaNoDictionary = Connection.GetConnectedWorkObjectPorts(Nothing, True)
                If Ports.Count > 0 Then

                    Dim ConnectionPort As VeltaNoConnectionPort = TryCast(Ports.List.Item(0), VeltaNoConnectionPort)
                    If ConnectionPort IsNot Nothing Then
                        _PortsToConnect = ConnectionPort.ConnectedThroughConnections(False, False)
                        _PortsToConnect.Add(ConnectionPort, "")
                        _PortsToConnect = VeltaNoConnectionSubGroup.RemoveOverlappingConnectedConnectionPort(_PortsToConnect)
                        Exit For
                    End If
                End If
            Next


        End If

        CleanUnconnectedPortsToConnect()

    End Sub

    ''' <summary>
    ''' Walks the indices from the end so that removing a port does not shift the ones still to
    ''' visit.
    ''' </summary>
    Private Sub CleanUnconnectedPortsToConnect()

        If _PortsToConnect Is Nothing Then Return
        For i As Integer = _PortsToConnect.Count - 1 To 0 Step -1
            Dim ConnectionPort As VeltaNoConnectionPort = TryCast(_PortsToConnect.List(i), VeltaNoConnectionPort)
            If ConnectionPort IsNot Nothing AndAlso GetConnectedConnectionConnectionPoint(ConnectionPort) Is Nothing Then
                _PortsToConnect.Remove(ConnectionPort)
            End If
        Next

    End Sub

    Private Sub CleanBridgedPorts()

        If _PortsToConnect Is Nothing OrElse _PortsToConnect.Count = 0 Then Exit Sub
        Dim ToRemovePorts As New VeltaNoDictionary
        For Each ConnectionPort As VeltaNoConnectionPort In _PortsToConnect.List
            If ConnectionPort.ParentTerminalJunction IsNot Nothing Then
                Dim TheBrideFamily As VeltaNoBridgeFamily = GetBridgeFamilyForJunction(ConnectionPort.ParentTerminalJunction)
                If TheBrideFamily IsNot Nothing Then ToRemovePorts.Add(ConnectionPort, "")
            End If
        Next

        For Each ConnectionPort As VeltaNoConnectionPort In ToRemovePorts.List
            _PortsToConnect.Remove(ConnectionPort)
        Next

    End Sub

    ''' <summary>
    ''' Searches the cached families for the junction. On a miss, it caches the junction's own
    ''' family but still returns Nothing, so only a later call for a junction of that family returns
    ''' it.
    ''' </summary>
    Private Function GetBridgeFamilyForJunction(ByVal SourceJuction As VeltaNoTerminalJunction) As VeltaNoBridgeFamily

        If SourceJuction Is Nothing Then Return Nothing
        For Each BridgeFamily As VeltaNoBridgeFamily In BridgeFamilies
            If BridgeFamily.ContainsKey(SourceJuction.ID) Then Return BridgeFamily
        Next
        BridgeFamilies.Add(SourceJuction.GetBridgeFamily(Nothing))
        Return Nothing
    End Function

    ''' <summary>
    ''' Drops every group whose ConnectsBridgedPorts is True. Candidates are collected first because
    ''' removing from a List inside its own For Each throws InvalidOperationException.
    ''' ConnectedPorts and ProcessedPorts are left as they were.
    ''' </summary>
    Private Sub CleanBridgedPortsV2()

        If _PortsToConnect Is Nothing OrElse _PortsToConnect.Count = 0 Then Exit Sub
        Dim ToRemoveNetBranchConnectionGroup As New List(Of VeltaNoNetBranchConnectionGroup)
        For Each NetBranchConnectionGroup As VeltaNoNetBranchConnectionGroup In Me.NetBranchConnectionGroups
            If NetBranchConnectionGroup.ConnectsBridgedPorts Then ToRemoveNetBranchConnectionGroup.Add(NetBranchConnectionGroup)
        Next
        For Each NetBranchConnectionGroup As VeltaNoNetBranchConnectionGroup In ToRemoveNetBranchConnectionGroup
            Me.NetBranchConnectionGroups.Remove(NetBranchConnectionGroup)
        Next

    End Sub

End Class
