Option Explicit On
Option Strict On

''' <summary>
''' Groups connections that are electrically one net. Instances are kept in two shared caches,
''' one per FlowThrough mode, and reused until ClearCashedConnectionGroups.
''' </summary>
Public Class VeltaNoConnectionGroup

#Region "Member Variables"
    Private _Connections As List(Of VeltaNoConnection)
    Private _Net As VeltaNoEquipotential
    Private _NetPresenceEnsured As Boolean
    Private _NetBranchConnectionGroups As New List(Of VeltaNoNetBranchConnectionGroup)
    Private _AvailableConnectionPort As New VeltaNoDictionary 'containing the next available connection port of every connection in the network of connection group
    ''' <summary>
    ''' Filled once by BlankNetBranches and never rebuilt for this instance.
    ''' </summary>
    Private _CashedBlankNetBranches As List(Of VeltaNoNetBranchConnectionGroup) = Nothing
    Private _NetConnectionSubGroups As List(Of VeltaNoConnectionSubGroup) = Nothing
    Private _CashedSubGroupsPerConnection As Dictionary(Of VeltaNoConnection, VeltaNoConnectionSubGroup)
    Private _CashedNetBranchConnectionGroups As List(Of VeltaNoNetBranchConnectionGroup)
    ''' <summary>
    ''' Keyed per connection, so every connection of a group maps to the same instance. The two
    ''' caches are kept apart because grouping with and without flow-through gives different
    ''' groups for the same connection.
    ''' </summary>
    Private Shared _CashedNoneFlowThroughConnectionGroups As New Dictionary(Of VeltaNoConnection, VeltaNoConnectionGroup)
    Private Shared _CashedFlowThroughConnectionGroups As New Dictionary(Of VeltaNoConnection, VeltaNoConnectionGroup)
#End Region
#Region "Properties"
    Public ReadOnly Property Connections As List(Of VeltaNoConnection)
        Get
            Return _Connections
        End Get
    End Property
    Public ReadOnly Property Net As VeltaNoEquipotential
        Get
            Return _Net
        End Get
    End Property
    Public ReadOnly Property NetPresenceEnsured As Boolean
        Get
            Return _NetPresenceEnsured
        End Get
    End Property
    Private ReadOnly Property NetBranchConnectionGroups As List(Of VeltaNoNetBranchConnectionGroup)
        Get
            Return _NetBranchConnectionGroups
        End Get
    End Property
    Public ReadOnly Property AvailableConnectionPort As VeltaNoDictionary
        Get
            Return _AvailableConnectionPort
        End Get
    End Property
    Private Shared ReadOnly Property CashedNoneFlowThroughConnectionGroups As Dictionary(Of VeltaNoConnection, VeltaNoConnectionGroup)
        Get
            Return _CashedNoneFlowThroughConnectionGroups
        End Get
    End Property
    Private Shared ReadOnly Property CashedFlowThroughConnectionGroups As Dictionary(Of VeltaNoConnection, VeltaNoConnectionGroup)
        Get
            Return _CashedFlowThroughConnectionGroups
        End Get
    End Property
    Private ReadOnly Property BlankNetBranches As List(Of VeltaNoNetBranchConnectionGroup)
        Get
            'gets all netbranches  corresponding to the connection group
            If _CashedBlankNetBranches Is Nothing Then _CashedBlankNetBranches = GetNetBranchConnectionGroups(True)
            Return _CashedBlankNetBranches
        End Get
    End Property
    Public ReadOnly Property NetConnectionSubGroups As List(Of VeltaNoConnectionSubGroup)
        Get
            'if the connection is considered as a harness (all connections present)
            'Otherwise, the connection may behave as a multipole (harness with breaks) or as a series of wires with junctions.
            If _NetConnectionSubGroups Is Nothing Then
                _NetConnectionSubGroups = New List(Of VeltaNoConnectionSubGroup)
                _CashedSubGroupsPerConnection = New Dictionary(Of VeltaNoConnection, VeltaNoConnectionSubGroup)
                Dim ConnectionTraffic1 As New List(Of VeltaNoConnection)
                For Each CurrentConnection As VeltaNoConnection In Connections
                    ' Skips connections already covered by an earlier subgroup, so each
                    ' subgroup is built only once.
                    If ConnectionTraffic1.Contains(CurrentConnection) = False Then
                        Dim ConnectionTraffic As List(Of VeltaNoConnection) = Nothing
                        Dim SubGroup As New VeltaNoConnectionSubGroup(CurrentConnection, ConnectionTraffic)
                        For Each TrafficedConnection In SubGroup.Connections
                            ConnectionTraffic1.Add(TrafficedConnection)
                        Next
                        ' Empty subgroups are dropped from both the list and the
                        ' per-connection map.
                        If SubGroup.Connections.Count > 0 Then
                            _NetConnectionSubGroups.Add(SubGroup)
                            For Each CashedConnection In SubGroup.Connections
                                ' Dictionary.Add throws if a connection has already been
                                ' mapped to an earlier subgroup.
                                _CashedSubGroupsPerConnection.Add(CashedConnection, SubGroup)
                            Next
                        End If
                        Continue For
                    End If
                Next
            End If
            Return _NetConnectionSubGroups
        End Get
    End Property
    Public ReadOnly Property SubGroupsPerConnection As Dictionary(Of VeltaNoConnection, VeltaNoConnectionSubGroup)
        Get
            'gets a list of all sub groups (coming from a module connector on one side)
            'the key is the first connection of the subgroup, the value is the subgroup.
            If _CashedSubGroupsPerConnection Is Nothing Then
                ' Read only for its side effect: building the subgroups also fills
                ' _CashedSubGroupsPerConnection.
                Dim SubGroups As List(Of VeltaNoConnectionSubGroup) = NetConnectionSubGroups
            End If
            Return _CashedSubGroupsPerConnection
        End Get
    End Property
    Public ReadOnly Property IsHarness As Boolean
        Get
            ' An empty group is not a harness. Without this check, the loop below would return
            ' True for no connections.
            If Connections Is Nothing OrElse Connections.Count = 0 Then Return False
            For Each CurrentConnection As VeltaNoConnection In Connections
                If Not CurrentConnection.IsHarness Then Return False
            Next
            Return True
        End Get
    End Property
    Private ReadOnly Property CashedNetBranchConnectionGroups As List(Of VeltaNoNetBranchConnectionGroup)
        Get
            Return _CashedNetBranchConnectionGroups
        End Get
    End Property
#End Region
    ''' <summary>
    ''' A port can appear more than once when several connection points share one position.
    ''' </summary>
    Public Function GetConnectedPorts() As List(Of VeltaNoConnectionPort)
        'look for connector port and obtains the associated connection node
        Dim ListOfConnectorPort As New List(Of VeltaNoConnectionPort)
        For Each CurrentConnection In Connections
            For Each CurrentConnectionPortPoint As VeltaNoConnectionPoint In CurrentConnection.ConnectionPoints.List
                If CurrentConnectionPortPoint.TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(CurrentConnectionPortPoint.Index(CurrentConnectionPortPoint.TopLevelParentGraphicalElement)) Then
                    Dim ConnectionPoints As VeltaNoDictionary = CurrentConnectionPortPoint.TopLevelParentGraphicalObject.ConnectionPointPositionList.Item(CurrentConnectionPortPoint.Index(CurrentConnectionPortPoint.TopLevelParentGraphicalElement))
                    For Each NextConnectionPortPoint As VeltaNoConnectionPoint In ConnectionPoints.List
                        If Not NextConnectionPortPoint.RepresentedConnectionPort Is Nothing Then ListOfConnectorPort.Add(NextConnectionPortPoint.RepresentedConnectionPort)
                    Next
                End If
            Next
        Next
        Return ListOfConnectorPort
    End Function
    Public Sub LinkAllConnectionsToEquipotential()
        ' Does nothing until a net has been assigned or created.
        If Net Is Nothing Then Exit Sub
        For Each Conn As VeltaNoConnection In Connections
            ' Assigns only where the net differs, so connections already on it are left
            ' untouched.
            If Not Conn.AssociatedEquipotential Is Net Then Conn.AssociatedEquipotential = Net
        Next
    End Sub
    Public Sub EnsureEquiptentialExists(Optional ByVal CurrentNet As VeltaNoEquipotential = Nothing, _
                                        Optional ByVal SourceConnection As VeltaNoConnection = Nothing)
        'If net present, sub is inactive.
        'Makes sure that the net is present (creates a net if not present).
        'Ensures all connection and connection to net link are present
        ' If this conn group existst, Sourceconnection is not used
        If Connections.Count = 0 Then Exit Sub
        ' An existing net wins, and both arguments are then ignored.
        If Not Net Is Nothing Then Exit Sub
        Dim CurrentConnection As VeltaNoConnection = Connections(0)
        ' With no equipotential class on the first connection, no net is created and
        ' NetPresenceEnsured stays False. A later cached lookup with EnsureNetPresence will
        ' then try again.
        If CurrentConnection.EquipotentialClass Is Nothing Then Exit Sub
        If Not CurrentNet Is Nothing Then
            _Net = CurrentNet
        Else
            Dim ConnectionsToAddInNewEqui As List(Of VeltaNoConnection)
            ' With a source connection, the new net starts with that single connection instead
            ' of the whole group.
            If Not SourceConnection Is Nothing Then
                ConnectionsToAddInNewEqui = New List(Of VeltaNoConnection)
                ConnectionsToAddInNewEqui.Add(SourceConnection)
            Else
                ConnectionsToAddInNewEqui = Connections
            End If
            ' The net class name is taken from the first connection only.
            _Net = VeltaNoEquipotential.CreateNewEquipotential(CurrentConnection.RootWorkObject, ConnectionsToAddInNewEqui, CurrentConnection.EquipotentialClass.Name, False, False, Nothing, False)
        End If
        _NetPresenceEnsured = True
    End Sub
    Public Function GetOrCreateNet(Optional ByVal SourceConnection As VeltaNoConnection = Nothing) As VeltaNoEquipotential
        'ensures that every connection of the conn group is attributed the same equipotential if equipotential exist
        'if multiple equipotentials exist in the group , the result is indetermine
        'If there is a net assigned to one of the connection of ConnGroup, all group connections are attributed this net
        Dim SortedConnections As VeltaNoDictionary = VeltaNoConnection.SortConnectionsBasedOnGraphicalPosition(Connections)
        For Each Conn As VeltaNoConnection In SortedConnections.List
            If Not Conn.AssociatedEquipotential Is Nothing Then Return Conn.AssociatedEquipotential
        Next
        'If still no net found, then creation of one
        EnsureEquiptentialExists(Nothing, SourceConnection)
        Return _Net
    End Function
    Public Sub ProcessNetBranches()
        'Purpose : default creation of the net branches in the blind mode:
        'Put a net branch for : each cable portion of the connection
        'One net branch for each: all wired indivdually present between two bounding modules 
        If Connections Is Nothing OrElse Connections.Count = 0 Then Return
        If Net Is Nothing Then Exit Sub 'this line is very important as in routing I automatrically create the equipotential
        'first, check that all connection points are not netbranch classes
        Dim NetBranchControllingTheConnection As Boolean = False
        ' A net branch class on any single connection switches the whole group to class-driven
        ' net branches.
        For Each CurrentConnection In Connections
            If Not CurrentConnection.NetBranchClass Is Nothing Then
                NetBranchControllingTheConnection = True
                Exit For
            End If
        Next
        If Not NetBranchControllingTheConnection Then
            ' No class controls the group, so every net branch under the net is removed.
            Net.DeleteChildrenNetBranches()
            Exit Sub
        End If
        'netbranches are driven by a netbranch class
        NetBranchConnectionGroups.Clear()
        If VeltaNoGlobalStuff.Session.GetViewerStatusForFunctionCall("WireProcessing", False, 1) > -1 Then Exit Sub 'this happens when multiple afters are called in viewer delegate call
        ' Returns the cached list if one exists, so repeated calls reuse the first result.
        For Each currentNetBranch As VeltaNoNetBranchConnectionGroup In GetNetBranchConnectionGroups()
            NetBranchConnectionGroups.Add(currentNetBranch)
        Next
        UpdateNetBranchesForSubConnectionGroups()
    End Sub
    Private Sub UpdateNetBranchesForSubConnectionGroups()
        If Net Is Nothing Then Return
        Dim UpdatedNetBranchList As New VeltaNoDictionary
        For Each CurrentNetBranchGroup In NetBranchConnectionGroups
            Dim CurrentNetBranch As VeltaNoNetBranch = CurrentNetBranchGroup.UpdateNetbranch()
            ' A group whose update yields no branch is left out, so that branch counts as
            ' residual below.
            If CurrentNetBranch Is Nothing Then Continue For
            UpdatedNetBranchList.Add(CurrentNetBranch, "")
        Next
        If Not Net Is Nothing Then
            ' Loops over a new dictionary built from the children, not the children
            ' themselves, because branches are deleted inside the loop.
            Dim ResidualNetBranches As New VeltaNoDictionary(Net.ChildrenNetBranches)
            For Each branch As VeltaNoNetBranch In ResidualNetBranches.List
                ' Branches that are not among the updated ones are deleted.
                If UpdatedNetBranchList.ContainsKey(branch.ID) = False Then DirectCast(branch, VeltaNoWorkObject).DeleteObject(False, True, False, False)
            Next
            ' Reset after the deletions so the net does not report removed branches.
            Net.ResetCashedValues(False, Nothing)
        End If
    End Sub
    Public Function GetNetBranchConnectionGroups(Optional ByVal OverrideNetBranchClass As Boolean = False) As List(Of VeltaNoNetBranchConnectionGroup)
        'gets the correct net branch for a transfer. The boolean adress ask for new created branches or not

        'checks if the net branches have been cashed

        Dim NetBranchConnectionGroupsResult As New List(Of VeltaNoNetBranchConnectionGroup)
        If Not OverrideNetBranchClass AndAlso Not CashedNetBranchConnectionGroups Is Nothing Then Return _CashedNetBranchConnectionGroups
        Try
            For Each NetConnectionSubGroup As VeltaNoConnectionSubGroup In NetConnectionSubGroups
                ' The first true case wins, so a subgroup that is both harness and cable is
                ' handled as a harness.
                Select Case True
                    Case NetConnectionSubGroup.IsHarness, _
                         NetConnectionSubGroup.IsShield
                        NetBranchConnectionGroupsResult = NetConnectionSubGroup.GetNetBranchConnectionGroupsForHarness(NetBranchConnectionGroupsResult, OverrideNetBranchClass)
                    ' Cable subgroups add no net branches.
                    Case NetConnectionSubGroup.IsCable 'If Cable, we do not handle yet its connection (may be modified in the future)
                        Continue For
                    Case Else 'If wire, we try to simplify as much as possible the representantion using net branches
                        NetBranchConnectionGroupsResult = NetConnectionSubGroup.GetNetBranchConnectionGroupsForSingleWire(NetBranchConnectionGroupsResult, OverrideNetBranchClass)
                End Select
            Next
        Catch ex As Exception
            ' Any exception gives the caller an empty list.
            Return New List(Of VeltaNoNetBranchConnectionGroup)
        End Try
        If Not OverrideNetBranchClass Then _CashedNetBranchConnectionGroups = NetBranchConnectionGroupsResult
        Return NetBranchConnectionGroupsResult
    End Function
    Public Function GetNetBranchGroupsForConnection(ByVal SourceConnection As VeltaNoConnection) As List(Of VeltaNoNetBranchConnectionGroup)
        'gets the net branches controlling this connection
        Dim ListOfNetBranches As New List(Of VeltaNoNetBranchConnectionGroup)
        For Each NetBranchGroup As VeltaNoNetBranchConnectionGroup In BlankNetBranches
            ' Matching is by connection ID, not by reference.
            If NetBranchGroup.Connections.ContainsKey(SourceConnection.ID) Then ListOfNetBranches.Add(NetBranchGroup)
        Next
        Return ListOfNetBranches
    End Function
    Public Shared Function GetConnectionGroup(ByVal ReferenceConnection As VeltaNoConnection, _
                                              Optional ByVal EnsureNetPresence As Boolean = True, _
                                              Optional ByVal FlowThrough As Boolean = True) As VeltaNoConnectionGroup
        'provides the connection group associated with a connection
        Dim CurrentList As Dictionary(Of VeltaNoConnection, VeltaNoConnectionGroup) = GetReferenceCashedConnectionGroup(FlowThrough)
        If CurrentList.ContainsKey(ReferenceConnection) Then
            Dim ConnGroup As VeltaNoConnectionGroup = CurrentList(ReferenceConnection)
            ' Creates the net only once per cached group. Later lookups skip this call.
            If EnsureNetPresence And Not ConnGroup.NetPresenceEnsured Then
                ConnGroup.EnsureEquiptentialExists()
            End If
            Return ConnGroup
        Else
            ' The constructor registers the new group in the cache matching FlowThrough.
            Return New VeltaNoConnectionGroup(ReferenceConnection, EnsureNetPresence, FlowThrough)
        End If
    End Function
    Public Shared Function GetConnectionGroup(ByVal ConnectionList As List(Of VeltaNoConnection), _
                                             ByVal FlowThrough As Boolean, _
                                             Optional ByVal Net As VeltaNoEquipotential = Nothing) As VeltaNoConnectionGroup
        'creates a connectiongroup from a connection list
        'If the connection are linked to an resistance or a perfect switch, the group will span over these components
        If ConnectionList.Count = 0 Then Return Nothing
        Dim CurrentList As Dictionary(Of VeltaNoConnection, VeltaNoConnectionGroup) = GetReferenceCashedConnectionGroup(FlowThrough)
        For Each currentConnection In ConnectionList
            ' The first list member found in the cache decides the group. Other members of the
            ' list are not checked against it.
            If CurrentList.ContainsKey(currentConnection) Then Return CurrentList(currentConnection)
        Next
        Return New VeltaNoConnectionGroup(ConnectionList, Net, FlowThrough)
    End Function
    Public Shared Sub AddToCashedConnectionGroups(ByVal ConnectionList As List(Of VeltaNoConnection), _
                                                  ByVal CurrentConnectionGroup As VeltaNoConnectionGroup, _
                                                  ByVal FlowThrough As Boolean)
        Dim CurrentCashedConnectionGroups As Dictionary(Of VeltaNoConnection, VeltaNoConnectionGroup) = GetReferenceCashedConnectionGroup(FlowThrough)
        For Each CurrentConnection In ConnectionList
            ' Remove then Add moves a connection to the newest group instead of throwing on
            ' the duplicate key.
            If CurrentCashedConnectionGroups.ContainsKey(CurrentConnection) Then CurrentCashedConnectionGroups.Remove(CurrentConnection)
            CurrentCashedConnectionGroups.Add(CurrentConnection, CurrentConnectionGroup)
        Next
    End Sub
    Private Shared Function GetReferenceCashedConnectionGroup(ByVal FlowThrough As Boolean) As Dictionary(Of VeltaNoConnection, VeltaNoConnectionGroup)
        Select Case FlowThrough
            Case True
                Return CashedFlowThroughConnectionGroups
            Case Else
                Return CashedNoneFlowThroughConnectionGroups
        End Select
    End Function
    Public Shared Sub ClearCashedConnectionGroups()
        CashedFlowThroughConnectionGroups.Clear()
        CashedNoneFlowThroughConnectionGroups.Clear()
    End Sub
    Public Function GetConnectionSubGroupForConnection(ByVal SourceConnection As VeltaNoConnection) As VeltaNoConnectionSubGroup
        ' Nothing is returned for a connection that belongs to no non-empty subgroup.
        If SubGroupsPerConnection.ContainsKey(SourceConnection) Then
            Return SubGroupsPerConnection(SourceConnection)
        Else
            Return Nothing
        End If
    End Function
#Region "Constructors"
    Public Sub New(ByVal GroupedConnections As List(Of VeltaNoConnection), _
                   ByVal Net As VeltaNoEquipotential)
        Me.New(GroupedConnections, Net, True)
    End Sub
    Private Sub New(ByVal GroupedConnections As List(Of VeltaNoConnection), _
                    ByVal Net As VeltaNoEquipotential, _
                    ByVal FlowThrough As Boolean)
        _Connections = GroupedConnections
        _Net = Net
        ' Registered in the cache matching FlowThrough.
        AddToCashedConnectionGroups(_Connections, Me, FlowThrough) 'flow through connection nodes
        ' Does nothing unless a net was passed, because ProcessNetBranches exits when Net is
        ' Nothing.
        ProcessNetBranches()
    End Sub
    Public Sub New(ByVal ReferenceConnection As VeltaNoConnection, _
                  Optional ByVal EnsureNetPresence As Boolean = True, _
                  Optional ByVal FlowThrough As Boolean = True)
        _Connections = New List(Of VeltaNoConnection)
        ' If the position lookups below fail, the group holds only this connection and is not
        ' cached.
        _Connections.Add(ReferenceConnection) 'the reference connection is necessarily included in the group
        'Gets the connection that behave like the reference connection (net extension)
        'Chooses the reference connector and obtains the associated connection node
        Dim ReferenceConnectionPoint As VeltaNoConnectionPoint = DirectCast(ReferenceConnection.Position, VeltaNoConnectionPoint)
        If ReferenceConnectionPoint Is Nothing Then Exit Sub
        If Not ReferenceConnectionPoint.TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(ReferenceConnectionPoint.Index(ReferenceConnectionPoint.TopLevelParentGraphicalObject)) Then ReferenceConnectionPoint.TopLevelParentGraphicalObject.ListConnectionPointsByPosition(ReferenceConnectionPoint.TopLevelParentGraphicalObject.ListAllConnectionPoints(Nothing))
        Dim ConnectionPoints As VeltaNoDictionary = ReferenceConnectionPoint.TopLevelParentGraphicalObject.ConnectionPointPositionList.Item(ReferenceConnectionPoint.Index(ReferenceConnectionPoint.TopLevelParentGraphicalElement))
        If ConnectionPoints Is Nothing Then Exit Sub
        ' Replaces the single-connection list with every connection reached from the reference
        ' point.
        _Connections = ReferenceConnectionPoint.GetGroupedConnections(ConnectionPoints, Nothing, Nothing, Nothing, FlowThrough, _AvailableConnectionPort, True, False)
        ' Cached before the net lookup, so the group is registered even when no net is found.
        AddToCashedConnectionGroups(_Connections, Me, FlowThrough) 'flow through connection nodes
        For Each Conn In Connections
            ' The first connection carrying a net, in the order returned above, sets the
            ' group's net.
            If Not Conn.AssociatedEquipotential Is Nothing Then
                _Net = Conn.AssociatedEquipotential
                Exit For
            End If
        Next
        If EnsureNetPresence Then
            LinkAllConnectionsToEquipotential()
            ' Set even when no net was found. In that case nothing is linked, and cached
            ' lookups will not call EnsureEquiptentialExists afterwards.
            _NetPresenceEnsured = True
        End If
    End Sub
#End Region
End Class
