''' <summary>
''' Groups the connections that meet at one position and keeps net branches in step with each group.
''' VeltaNoConnectionSubGroup starts from a reference connection and collects the connections at its
''' connection point's position, along with the work-object ports they reach. It then splits that
''' set into VeltaNoNetBranchConnectionGroup instances, either by harness grouping or through
''' VeltaNoSingleWireGroupCalculator. Each VeltaNoNetBranchConnectionGroup lazily derives its
''' extremity ports and reference equipotential from its connections, then UpdateNetbranch finds,
''' creates or deletes the matching net branch and relinks it. Most derived values are cached on
''' first read and never reset, so they reflect the connections as they were at that moment.
''' </summary>
Public Class VeltaNoNetBranchConnectionGroup
    ''' <summary>
    ''' Stays Nothing when the constructor gets Nothing or an empty dictionary, which is why the
    ''' members below test Connections before looping.
    ''' </summary>
    Private _Connections As VeltaNoDictionary = Nothing 'Connections of the current netbranch
    ''' <summary>
    ''' Filled once by ConnectedExtremities and never rebuilt afterwards.
    ''' </summary>
    Private _ConnectedExtremities As VeltaNoDictionary = Nothing 'extremities of the netbranch = end points
    ''' <summary>
    ''' Cached by CurrentReferenceNet on the first successful lookup.
    ''' </summary>
    Private _CurrentReferenceNet As VeltaNoEquipotential 'Net associated to the current connections
    Private _ExistingNetBranches As New VeltaNoDictionary 'Not linked with specific ports but to all connected

    Public Sub New(Connections As VeltaNoDictionary)
        ' An early exit leaves _Connections as Nothing, so CurrentReferenceNet is Nothing and
        ' UpdateNetbranch returns Nothing for this group.
        If Connections Is Nothing OrElse Connections.Count = 0 Then Exit Sub
        _Connections = New VeltaNoDictionary(Connections)

    End Sub
    Public ReadOnly Property Connections As VeltaNoDictionary
        Get
            Return _Connections
        End Get
    End Property

    Public ReadOnly Property ConnectedExtremities As VeltaNoDictionary
        Get
            ' Built only on first read, so later changes to the connections' points are not picked
            ' up.
            If _ConnectedExtremities Is Nothing Then
                _ConnectedExtremities = New VeltaNoDictionary()

                If Connections IsNot Nothing Then
                    ' Walks connection, then its connection points, then the work-block points
                    ' connected to each one, and keeps the port each of those points represents.
                    ' Points without a represented port are skipped.
                    For Each X As VeltaNoConnection In Connections.List
                        For Each Y As VeltaNoConnectionPoint In X.ConnectionPoints.List
                            For Each Z As VeltaNoConnectionPoint In Y.ConnectedWorkBlocksConnectionPoints.List
                                If Z.RepresentedConnectionPort IsNot Nothing Then _ConnectedExtremities.Add(Z.RepresentedConnectionPort, "")
                            Next
                        Next
                    Next
                End If
            End If

            Return _ConnectedExtremities
        End Get
    End Property

    ''' <summary>
    ''' return the association to the extremities bot not linked with the extremities but to all connected
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ExistingNetBranches As VeltaNoDictionary
        Get
            Return _ExistingNetBranches
        End Get
    End Property
    Public ReadOnly Property CurrentReferenceNet As VeltaNoEquipotential
        Get
            ' If no connection has an associated equipotential, nothing is cached and the search
            ' runs again on every read.
            If _CurrentReferenceNet Is Nothing Then
                If Connections IsNot Nothing Then
                    For Each X As VeltaNoConnection In Connections.List
                        If X.AssociatedEquipotential IsNot Nothing Then
                            _CurrentReferenceNet = X.AssociatedEquipotential
                            Exit For
                        End If
                    Next
                End If
            End If

            Return _CurrentReferenceNet
        End Get
    End Property

    ''' <summary>
    ''' Recomputed on every read; CreateNewOrAssignDefaultCatalogPartIfPossible reads it twice, once
    ''' for the blank test and once for the file name.
    ''' </summary>
    Private ReadOnly Property DefaultPartNumber As String
        Get
            Dim _DefaultPartNumber As String = ""

            If Connections Is Nothing OrElse Connections.Count = 0 Then _
                Return _DefaultPartNumber

            'Look for the fist encounter with a connection that has a valid part number
            For Each X As VeltaNoConnection In Connections.List
                ' Only connections that carry a net branch class count. For example, A (no class,
                ' "P1"), B (class, "  ") and C (class, "P2") give "P2", because A is filtered out
                ' and B trims to blank.
                If X.NetBranchClass IsNot Nothing Then
                    If X.DefaultPartNumber.Trim <> "" Then
                        _DefaultPartNumber = X.DefaultPartNumber
                        Exit For
                    End If
                End If
            Next

            Return _DefaultPartNumber
        End Get
    End Property

    Public ReadOnly Property ConnectsBridgedPorts As Boolean
        Get
            ' Only the first two extremities are compared, so the outcome depends on the order in
            ' which ConnectedExtremities was filled.
            If ConnectedExtremities.Count < 2 Then Return False

            Dim Cp1 As VeltaNoConnectionPort = TryCast(ConnectedExtremities.List(0), VeltaNoConnectionPort)
            If Cp1 Is Nothing Then Return False
            If Cp1.ParentTerminalJunction Is Nothing Then Return False
            Dim Cp2 As VeltaNoConnectionPort = TryCast(ConnectedExtremities.List(1), VeltaNoConnectionPort)
            If Cp2 Is Nothing Then Return False
            If Cp2.ParentTerminalJunction Is Nothing Then Return False

            ' True when the second port's terminal junction ID appears in the bridge family of the
            ' first port's junction.
            If Cp1.ParentTerminalJunction.GetBridgeFamily(Nothing).ContainsKey(Cp2.ParentTerminalJunction.ID) Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Only the first element, and the second if it is a connection port, are looked up by ID among
    ''' the extremities; elements after the second are never checked.
    ''' </summary>
    Public Function Interconnects(ConnectedPorts As VeltaNoDictionary) As Boolean
        Try
            ' Nothing or an empty dictionary counts as not interconnecting, and so does any
            ' exception caught below.
            If ConnectedPorts Is Nothing OrElse ConnectedPorts.Count = 0 Then Return False
            Dim Cp1 As VeltaNoConnectionPort = TryCast(ConnectedPorts.List(0), VeltaNoConnectionPort)
            If Cp1 Is Nothing Then Return False
            If Not ConnectedExtremities.ContainsKey(Cp1.ID) Then Return False

            ' A one-element dictionary whose port is an extremity is enough to return True. A
            ' second element that is not a connection port is likewise ignored, and True is
            ' returned.
            If ConnectedPorts.Count <= 1 Then Return True
            Dim Cp2 As VeltaNoConnectionPort = TryCast(ConnectedPorts.List(1), VeltaNoConnectionPort)
            If Cp2 IsNot Nothing Then
                If Not ConnectedExtremities.ContainsKey(Cp2.ID) Then Return False
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Update existing netbranch if exist or create a new one
    ''' </summary>
    Public Function UpdateNetbranch() As VeltaNoNetBranch
        ' Without a reference net no branch can be looked up or created; it also means Connections
        ' is non-Nothing below, since the net is only ever found through Connections.
        If CurrentReferenceNet Is Nothing Then Return Nothing

        Dim ExistingNetBranch As VeltaNoNetBranch = Nothing

        ' For harness nets, the branch is looked up through the connections' own net branches. For
        ' other nets, the net's child branches are scanned and the first whose connected elements
        ' pass Interconnects is taken.
        If True = CurrentReferenceNet.Class.IsSubClassOf("Harness", True) Then
            ExistingNetBranch = GetExistingHarnessBranchForConnectionGroup(Connections)
        Else
            For Each Nb As VeltaNoNetBranch In CurrentReferenceNet.ChildrenNetBranches.List
                If Interconnects(Nb.GetConnectedElements) Then
                    ExistingNetBranch = Nb
                    Exit For
                End If
            Next
        End If

        ' When a single wire carries every connection of the group, no net branch is kept: any
        ' matching one is deleted and Nothing is returned.
        If Me.IsCableWired Then
            If ExistingNetBranch IsNot Nothing Then ExistingNetBranch.DeleteObject(True, True, False, False)
            Return Nothing
        Else
            'Create net branch if not found
            If ExistingNetBranch Is Nothing Then
                'Get net branch to create
                Dim ExpectedNetBranchClass As VeltaNoClass = Nothing
                ' The class comes from the first connection that has one; differing classes on
                ' later connections are ignored.
                If Connections IsNot Nothing Then
                    For Each X As VeltaNoConnection In Connections.List
                        If X.NetBranchClass IsNot Nothing Then
                            ExpectedNetBranchClass = X.NetBranchClass
                            Exit For
                        End If
                    Next
                End If

                If ExpectedNetBranchClass Is Nothing Then Return Nothing

                ExistingNetBranch = CreateNewOrAssignDefaultCatalogPartIfPossible(ExpectedNetBranchClass)

                'NetBranch creation fail
                If ExistingNetBranch Is Nothing Then Return Nothing
            End If

            If ExistingNetBranch Is Nothing Then Return Nothing

            'Update existing Link branch contents
            'Delete all unwanted links
            Dim AssociatedConnectionCopy As New VeltaNoDictionary(ExistingNetBranch.AssociatedConnections)

            For Each X As VeltaNoConnection In AssociatedConnectionCopy.List
                ' Any connection linked to the branch but absent from this group loses its link.
                If Not Connections.ContainsKey(X.ID) Then
                    'Remove link
                    ExistingNetBranch.UnlinkFrom(X, VeltaNoRelationalLink.LinkDirections.NONE, "", False)
                End If
            Next

            'Update connections source and end connection points top point and end points
            ExistingNetBranch.ResetCashedValues(False, Nothing)

            'create required links
            For Each X As VeltaNoConnection In Connections.List
                ' Only connections not yet associated get a new "ImplementedBy" link, so
                ' connections that were already linked are left as they are.
                If Not ExistingNetBranch.AssociatedConnections.ContainsKey(X.ID) Then
                    X.LinkWith(ExistingNetBranch, "ImplementedBy", Nothing, True)
                End If
            Next

            Return ExistingNetBranch
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when the class has no catalogue. With a blank default part number, it
    ''' creates a plain work object of that class under the reference net. Otherwise it tries the
    ''' catalogue file for the part and falls back to a plain work object.
    ''' </summary>
    Protected Overridable Function CreateNewOrAssignDefaultCatalogPartIfPossible(NetBranchClass As VeltaNoClass) As VeltaNoNetBranch
        If NetBranchClass Is Nothing OrElse
            NetBranchClass.Catalogue Is Nothing Then Return Nothing

        If CurrentReferenceNet Is Nothing Then Return Nothing

        If DefaultPartNumber.Trim = "" Then Return TryCast(VeltaNoWorkObject.CreateNewWorkObject(CurrentReferenceNet, NetBranchClass.Name, Nothing, False), VeltaNoNetBranch)

        ' The file path is the catalogue folder, the part number with system characters replaced
        ' by underscores, and ".VeltaNoFile". For example, catalogue path "Parts" and part number
        ' "P100" give "Parts\P100.VeltaNoFile" on Windows, provided nothing in "P100" needs
        ' replacing.
        Dim NetBranchFilePath As String = NetBranchClass.Catalogue.Path & System.IO.Path.DirectorySeparatorChar & VeltaNoFileSystem.ReplaceSystemCharactersWithUnderscore(DefaultPartNumber) & ".VeltaNoFile"
        Dim DefaultNetBranch As VeltaNoNetBranch = Nothing

        ' A missing file, or a load that does not yield a net branch, ends in the plain-creation
        ' fallback below.
        If System.IO.File.Exists(NetBranchFilePath) Then
            DefaultNetBranch = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, CurrentReferenceNet, NetBranchFilePath, False, "", False, False, False), VeltaNoNetBranch)
        End If

        If DefaultNetBranch Is Nothing Then
            Return TryCast(VeltaNoWorkObject.CreateNewWorkObject(CurrentReferenceNet, NetBranchClass.Name, Nothing, False), VeltaNoNetBranch)
        End If

        Return DefaultNetBranch
    End Function

    ''' <summary>
    ''' True when at least one wire on the group's connections has every group connection in its
    ''' AssociatedConnections. For example, with connections A and B, a wire on A only fails while a
    ''' wire on A and B returns True.
    ''' </summary>
    Private Function IsCableWired() As Boolean
        'Get all existing wires
        Dim ExistingWires As New VeltaNoDictionary

        ' Nothing connections means no wire can be found, so the group counts as not wired.
        If Connections Is Nothing Then Return False

        For Each X As VeltaNoConnection In Connections.List
            For Each Y As VeltaNoWire In X.AssociatedWires(Nothing).List
                ExistingWires.Add(Y, "")
            Next
        Next
        'Search connected wires
        For Each W As VeltaNoWire In ExistingWires.List
            Dim AllWiredConnections As Boolean = True
            For Each C As VeltaNoConnection In Connections.List
                If Not W.AssociatedConnections.ContainsKey(C.ID) Then
                    'Not wired
                    AllWiredConnections = False
                    Exit For
                End If
            Next

            ' Returns on the first wire that covers the whole group; the remaining wires are not
            ' checked.
            If AllWiredConnections Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns the first harness branch, over all connections in order, whose ParentHarness is the
    ''' very same object as the reference net. Non-harness net branches are skipped.
    ''' </summary>
    Private Function GetExistingHarnessBranchForConnectionGroup(ConnectionGroup As VeltaNoDictionary) As VeltaNoHarnessBranch
        If ConnectionGroup Is Nothing OrElse ConnectionGroup.Count = 0 Then Return Nothing

        For Each X As VeltaNoConnection In ConnectionGroup.List
            For Each Nb As VeltaNoNetBranch In X.AssociatedNetBranches.List
                Dim Hb As VeltaNoHarnessBranch = TryCast(Nb, VeltaNoHarnessBranch)
                If Hb IsNot Nothing Then
                    If Hb.ParentHarness Is CurrentReferenceNet Then Return Hb
                End If
            Next
        Next

        Return Nothing

    End Function


End Class

''' <summary>
''' Collects the connections grouped at the position of one reference connection, together with the
''' work-object ports they reach, and derives net branch groups and wire associations from them.
''' </summary>
Public Class VeltaNoConnectionSubGroup
    ''' <summary>
    ''' GetGroupedConnections fills this, and the constructor then replaces it with the
    ''' de-duplicated result of RemoveOverlappingConnectedConnectionPort.
    ''' </summary>
    Private _ConnectedWorkObjectPorts As New VeltaNoDictionary
    ''' <summary>
    ''' ProcessedConnections is passed on to GetGroupedConnections. When the caller supplies a
    ''' variable holding Nothing, the new list created here is handed back through ByRef.
    ''' </summary>
    Public Sub New(ReferenceConnection As VeltaNoConnection, Optional ByRef ProcessedConnections As List(Of VeltaNoConnection) = Nothing)
        Try
            If ReferenceConnection Is Nothing Then Exit Sub
            If ProcessedConnections Is Nothing Then ProcessedConnections = New List(Of VeltaNoConnection)

            Dim RefCp As VeltaNoConnectionPoint = TryCast(ReferenceConnection.Position, VeltaNoConnectionPoint)
            ' A reference connection whose position is not a connection point gives an empty
            ' group.
            If RefCp Is Nothing Then Exit Sub

            ' The position list of the top-level object is rebuilt from all its connection points
            ' when the reference point's index is missing from it.
            If Not RefCp.TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(RefCp.Index(RefCp.TopLevelParentGraphicalObject)) Then
                RefCp.TopLevelParentGraphicalObject.ListConnectionPointsByPosition(RefCp.TopLevelParentGraphicalObject.ListAllConnectionPoints(Nothing))
            End If

            Dim ConnectionPointAtSamePosition As VeltaNoDictionary = RefCp.TopLevelParentGraphicalObject.ConnectionPointPositionList.Item(RefCp.Index(RefCp.TopLevelParentGraphicalElement))

            _Connections = RefCp.GetGroupedConnections(ConnectionPointAtSamePosition, Nothing, Nothing, ProcessedConnections, False, _ConnectedWorkObjectPorts, True, False)
            _ConnectedWorkObjectPorts = RemoveOverlappingConnectedConnectionPort(_ConnectedWorkObjectPorts)
        Catch ex As Exception
            ' Any failure leaves Connections empty; ConnectedWorkObjectPorts keeps whatever had
            ' been added before the exception.
            _Connections = New List(Of VeltaNoConnection)
        End Try
    End Sub

    Public ReadOnly Property ConnectedWorkObjectPorts As VeltaNoDictionary
        Get
            Return _ConnectedWorkObjectPorts
        End Get
    End Property

    Private _Connections As New List(Of VeltaNoConnection)
    Public ReadOnly Property Connections As List(Of VeltaNoConnection)
        Get
            Return _Connections
        End Get
    End Property

    ''' <summary>
    ''' True as soon as any single connection is a harness; an empty group gives False.
    ''' </summary>
    Public ReadOnly Property IsHarness As Boolean
        Get
            For Each X As VeltaNoConnection In Connections
                If X.IsHarness Then Return True
            Next

            Return False
        End Get
    End Property

    ''' <summary>
    ''' True if any connection's equipotential class is a subclass of "Cable"; connections without
    ''' an equipotential class are skipped.
    ''' </summary>
    Public ReadOnly Property IsCable As Boolean
        Get
            For Each X As VeltaNoConnection In Connections
                If X.EquipotentialClass IsNot Nothing AndAlso
                    X.EquipotentialClass.IsSubClassOf("Cable", True) Then
                    Return True
                End If
            Next

            Return False
        End Get
    End Property

    Public ReadOnly Property IsShield As Boolean
        Get
            For Each X As VeltaNoConnection In Connections
                If X.IsShield Then Return True
            Next

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Keeps one port per pair of linked connection point top-level object and index, with the
    ''' first port seen winning. Ports without a linked connection point are dropped. For example,
    ''' P1 and P2 both linked to index "3" on object G keep only P1.
    ''' </summary>
    Public Shared Function RemoveOverlappingConnectedConnectionPort(ConnectedWorkObjectPorts As VeltaNoDictionary) As VeltaNoDictionary
        Dim CpList As New Dictionary(Of VeltaNoGraphicalObject, Dictionary(Of String, VeltaNoConnectionPort))
        For Each X As VeltaNoConnectionPort In ConnectedWorkObjectPorts.List
            If X.LinkedConnectionPoint IsNot Nothing Then
                If Not CpList.ContainsKey(X.LinkedConnectionPoint.TopLevelParentGraphicalObject) Then CpList.Add(X.LinkedConnectionPoint.TopLevelParentGraphicalObject, New Dictionary(Of String, VeltaNoConnectionPort))
                Dim Dic As Dictionary(Of String, VeltaNoConnectionPort) = CpList(X.LinkedConnectionPoint.TopLevelParentGraphicalObject)
                Dim Index As String = X.LinkedConnectionPoint.Index(X.LinkedConnectionPoint.TopLevelParentGraphicalObject)
                If Not Dic.ContainsKey(Index) Then Dic.Add(Index, X)
            End If
        Next

        Dim _ConnectedWorkObjectPorts As New VeltaNoDictionary
        For Each X As Dictionary(Of String, VeltaNoConnectionPort) In CpList.Values
            For Each Cp As VeltaNoConnectionPort In X.Values
                _ConnectedWorkObjectPorts.Add(Cp, "")
            Next
        Next

        Return _ConnectedWorkObjectPorts
    End Function

    ''' <summary>
    ''' Groups the connections at each connection's position into harness branch groups and appends
    ''' them to the given list, creating the list when it is Nothing. ConnectionGroupList and the
    ''' grounded-port set are shared by every call in the loop.
    ''' </summary>
    Public Function GetNetBranchConnectionGroupsForHarness(Optional AlreadyListedNetBranchConnectionGroups As List(Of VeltaNoNetBranchConnectionGroup) = Nothing, Optional ByVal OverrideNetBranchClass As Boolean = False) As List(Of VeltaNoNetBranchConnectionGroup)
        If AlreadyListedNetBranchConnectionGroups Is Nothing Then AlreadyListedNetBranchConnectionGroups = New List(Of VeltaNoNetBranchConnectionGroup)
        Dim ConnectionGroupList As New VeltaNoDictionary
        Dim AlreadyProcessedGroundedConnectionPorts As New HashSet(Of String)

        For Each X As VeltaNoConnection In Connections
            ' Skips connections already present in ConnectionGroupList, which is passed to each
            ' grouping call below.
            If Not ConnectionGroupList.ContainsKey((X.ID)) Then

                ' CType throws when Position is a non-Nothing object that is not a connection
                ' point; outside a Try, that exception reaches the caller.
                Dim CurrentConnectionPoint As VeltaNoConnectionPoint = CType(X.Position, VeltaNoConnectionPoint)
                If CurrentConnectionPoint IsNot Nothing Then
                    If Not CurrentConnectionPoint.TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(CurrentConnectionPoint.Index(CurrentConnectionPoint.TopLevelParentGraphicalObject)) Then
                        CurrentConnectionPoint.TopLevelParentGraphicalObject.ListConnectionPointsByPosition(CurrentConnectionPoint.TopLevelParentGraphicalObject.ListAllConnectionPoints(Nothing))
                    End If

                    Dim ConnectionPointAtSamePosition As VeltaNoDictionary = CurrentConnectionPoint.TopLevelParentGraphicalObject.ConnectionPointPositionList.Item(CurrentConnectionPoint.Index(CurrentConnectionPoint.TopLevelParentGraphicalElement))

                    Dim ConnectionGroup As VeltaNoDictionary = CurrentConnectionPoint.GetGroupedConnectionsForHarnessBranch(ConnectionPointAtSamePosition, Nothing, AlreadyProcessedGroundedConnectionPorts, ConnectionGroupList, OverrideNetBranchClass)

                    ' An empty or Nothing result adds no group.
                    If ConnectionGroup IsNot Nothing AndAlso ConnectionGroup.Count > 0 Then
                        AlreadyListedNetBranchConnectionGroups.Add(New VeltaNoNetBranchConnectionGroup(ConnectionGroup))
                    End If

                End If

            End If
        Next

        Return AlreadyListedNetBranchConnectionGroups
    End Function

    Public Function GetNetBranchConnectionGroupsForSingleWire(Optional AlreadyListedNetBranchConnectionGroups As List(Of VeltaNoNetBranchConnectionGroup) = Nothing, Optional ByVal OverrideNetBranchClass As Boolean = False) As List(Of VeltaNoNetBranchConnectionGroup)
        If AlreadyListedNetBranchConnectionGroups Is Nothing Then AlreadyListedNetBranchConnectionGroups = New List(Of VeltaNoNetBranchConnectionGroup)

        ' The groups come entirely from VeltaNoSingleWireGroupCalculator and are appended to the
        ' given list.
        Dim WireGroupCalculator As New VeltaNoSingleWireGroupCalculator(Me, Nothing)
        AlreadyListedNetBranchConnectionGroups.AddRange(WireGroupCalculator.NetBranchConnectionGroups)

        Return AlreadyListedNetBranchConnectionGroups
    End Function
    ''' <summary>
    ''' Keyed by wire; holds the connections of the cable path accepted for that wire. It is filled
    ''' together with the reverse map below.
    ''' </summary>
    Private _CashedConnectionsToWires As Dictionary(Of VeltaNoWire, VeltaNoDictionary)
    Private ReadOnly Property ConnectionsToWires As Dictionary(Of VeltaNoWire, VeltaNoDictionary)
        Get
            ' Whichever cache is read first triggers one build that fills both maps; neither is
            ' ever invalidated.
            If _CashedConnectionsToWires Is Nothing Then Call ProcessWiresToConnectionAssociations()
            Return _CashedConnectionsToWires
        End Get
    End Property

    Private _CashedWiresToConnections As Dictionary(Of VeltaNoConnection, VeltaNoDictionary)
    Private ReadOnly Property WiresToConnections As Dictionary(Of VeltaNoConnection, VeltaNoDictionary)
        Get
            If _CashedWiresToConnections Is Nothing Then Call ProcessWiresToConnectionAssociations()
            Return _CashedWiresToConnections
        End Get
    End Property

    ''' <summary>
    ''' For each wire, collects the group connections linked to it. The wire is accepted only when
    ''' some cable path of the first of those connections contains all of them. An accepted wire
    ''' maps to that whole path, which may reach beyond this group, and each connection on the path
    ''' maps back to the wire. Wires with no matching path appear in neither map.
    ''' </summary>
    Private Sub ProcessWiresToConnectionAssociations()
        ' Both maps are assigned before the Try, so a failure leaves them non-Nothing and partly
        ' filled, and they are not rebuilt later.
        _CashedConnectionsToWires = New Dictionary(Of VeltaNoWire, VeltaNoDictionary)
        _CashedWiresToConnections = New Dictionary(Of VeltaNoConnection, VeltaNoDictionary)
        Try
            Dim WireToGroupedConnectionsDictionary As New Dictionary(Of VeltaNoWire, VeltaNoDictionary)
            For Each X As VeltaNoConnection In Connections
                For Each W As VeltaNoWire In X.LinkedWires.List
                    If Not WireToGroupedConnectionsDictionary.ContainsKey(W) Then
                        WireToGroupedConnectionsDictionary.Add(W, New VeltaNoDictionary)
                    End If

                    WireToGroupedConnectionsDictionary(W).Add(X, "")
                Next
            Next

            'Remove connection from wires if wires is linked with a connection that is not part of the group
            For Each X As KeyValuePair(Of VeltaNoWire, VeltaNoDictionary) In WireToGroupedConnectionsDictionary
                Dim LinkedConnectionGroup As VeltaNoDictionary = X.Value
                Dim CurrentWire As VeltaNoWire = X.Key

                If LinkedConnectionGroup.Count > 0 Then
                    ' Paths are taken from the first connection only, since an accepted path must
                    ' contain that connection anyway.
                    Dim Connection As VeltaNoConnection = TryCast(LinkedConnectionGroup.List(0), VeltaNoConnection)
                    If Connection IsNot Nothing Then
                        Dim AvailableCableWires As List(Of VeltaNoDictionary) = Connection.GetAvalaibleCableWirePaths
                        For Each AvailableCablePath As VeltaNoDictionary In AvailableCableWires
                            Dim IsWireAvailableForCurrentPath As Boolean = True
                            For Each CurrentConnection As VeltaNoConnection In LinkedConnectionGroup.List
                                If Not AvailableCablePath.ContainsKey(CurrentConnection.ID) Then
                                    IsWireAvailableForCurrentPath = False
                                    Exit For
                                End If
                            Next

                            If IsWireAvailableForCurrentPath Then
                                _CashedConnectionsToWires.Add(CurrentWire, New VeltaNoDictionary(AvailableCablePath))
                                For Each CurrentConnection As VeltaNoConnection In AvailableCablePath.List
                                    If Not _CashedWiresToConnections.ContainsKey(CurrentConnection) Then
                                        _CashedWiresToConnections.Add(CurrentConnection, New VeltaNoDictionary())
                                    End If

                                    _CashedWiresToConnections(CurrentConnection).Add(CurrentWire, "")
                                Next

                                ' Only the first path that covers the wire's connections is used.
                                Exit For
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing or unknown wire gives a new empty dictionary, never Nothing. A known wire returns
    ''' the cached dictionary itself, so changes made by the caller show up in later lookups.
    ''' </summary>
    Public Function GetConnectionsAssociatedToWire(SourceWire As VeltaNoWire) As VeltaNoDictionary
        If SourceWire Is Nothing Then Return New VeltaNoDictionary

        If ConnectionsToWires.ContainsKey(SourceWire) Then
            Return ConnectionsToWires(SourceWire)
        Else
            Return New VeltaNoDictionary
        End If
    End Function

    ''' <summary>
    ''' A Nothing or unknown connection gives a new empty dictionary. A known connection returns the
    ''' cached dictionary of the wires whose accepted path includes it.
    ''' </summary>
    Public Function GetWiresAssociatedToConnection(SourceConnection As VeltaNoConnection) As VeltaNoDictionary
        If SourceConnection Is Nothing Then Return New VeltaNoDictionary

        If WiresToConnections.ContainsKey(SourceConnection) Then
            Return WiresToConnections(SourceConnection)
        Else
            Return New VeltaNoDictionary
        End If
    End Function
End Class
