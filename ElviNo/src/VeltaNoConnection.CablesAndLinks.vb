' Connects a cable connection (a line from Position to Point1) to the wires of a cable, and keeps
' that link in step when junctions, clipboard actions or property edits change it. UpdateWires
' gathers the multi-core cable junctions on the connection's group, sorts them by sheet position
' and sends the first connection found at each one into ImplementInCableV2. ImplementInCableV2
' uses GetAvalaibleCableWirePaths to find paths of connections that an existing wire of the cable
' already fully covers, and reuses such a wire if one exists; otherwise it takes a compatible wire
' or creates one. LinkWithCable and LinkWithGraphicalBlock attach the connection group to a
' cable's equipotential and delete the old cable once nothing uses it.
Imports System.Drawing
Imports System.Windows.Forms
Partial Public Class VeltaNoConnection
    Inherits VeltaNoGraphicalBlock
    Implements IVeltaNoConnectionPointCarrier

    ''' <summary>
    ''' Sorts strings in reverse order: with x = "a" and y = "b", x &lt; y gives 1, so "b" comes
    ''' before "a". The comparison follows the file's Option Compare setting.
    ''' </summary>
    Public Class DescendingComparer
        Implements System.Collections.Generic.IComparer(Of String)

        Public Function Compare(ByVal x As String, ByVal y As String) As Integer _
            Implements System.Collections.Generic.IComparer(Of String).Compare
            If x < y Then
                ' If x is less than y, return 1 to reverse orders!
                Return 1
            ElseIf x = y Then
                Return 0
            Else
                Return -1
            End If
        End Function
    End Class

    ''' <summary>
    ''' Links this connection to a wire of SourceCable and returns True, or False when cabling
    ''' updates are blocked, Position is not a connection point, or an exception occurs. A wire is
    ''' reused only if its cable is SourceCable or a sub-cable of it and every connection it links
    ''' lies inside one candidate path. If no wire qualifies, a compatible wire from the top-most
    ''' cable is used, and a new wire is created only when the cable has a blank FilePath.
    ''' </summary>
    Public Function ImplementInCableV2(SourceCable As VeltaNoCable, _
                                       Optional AlreadyProcessedConnections As VeltaNoDictionary = Nothing, _
                                       Optional ByVal CrossPoint As Point = Nothing, _
                                       Optional ByVal ReferencedCableindicator As VeltaNoCableIndicator = Nothing, _
                                       Optional ForShield As Boolean = False) As Boolean
        Try
            ' declare
            If Session.GetViewerStatusForFunctionCall("UpdateCabling", False, 1) > -1 Then Return False
            If AlreadyProcessedConnections Is Nothing Then
                AlreadyProcessedConnections = New VeltaNoDictionary
            End If
            If Not Me.EquipotentialClass Is Nothing Then
                ' A connection whose equipotential class falls under "Cable shield" always gets a
                ' shield wire, whatever the caller passed.
                If Me.EquipotentialClass.IsSubClassOf("Cable shield", True) = True Then
                    ForShield = True
                End If
            End If
            UnderCableRepresentationBlock = Nothing
            ' A Point left at its default is (0,0), which IsEmpty reports as empty, so the wire
            ' text is moved only for a real crossing point with an indicator.
            If Not CrossPoint.IsEmpty AndAlso Not ReferencedCableindicator Is Nothing Then
                UnderCableRepresentationBlock = ReferencedCableindicator
                MoveWireTextToPoint(Me.TopLevelParentGraphicalObject, CrossPoint, ReferencedCableindicator)
            End If
            Dim CP = TryCast(Me.Position, VeltaNoConnectionPoint)
            If CP Is Nothing Then Return False
            Dim WireToLink As New VeltaNoDictionary
            Dim Bypass As New VeltaNoDictionary
            ' Each candidate is a dictionary of connections forming one possible path through this
            ' connection, keyed by ID.
            Dim LocalAvailableConnectionGroups = Me.GetAvalaibleCableWirePaths()
            ' find in the same cable and with all connections already linked the likeliest wire to which the connection needs to be linked to
            For Each LocalAvailableConnectionGroup In LocalAvailableConnectionGroups
                For Each LocalAlternateConnection As VeltaNoConnection In LocalAvailableConnectionGroup.List
                    For Each W As VeltaNoWire In LocalAlternateConnection.LinkedWires.List
                        If W.ParentCable.IsSubCableOf(SourceCable) Then
                            Dim DifferentAnchors As Boolean = True
                            For Each NC As VeltaNoConnection In W.LinkedConnections.List
                                ' One linked connection outside the path is enough to reject the
                                ' wire, so only wires whose connections all lie within the group
                                ' end up in Bypass.
                                If Not LocalAvailableConnectionGroup.ContainsKey(NC.ID) Then
                                    DifferentAnchors = False
                                    Exit For
                                End If
                            Next
                            If DifferentAnchors = True Then
                                Bypass.Add(W)
                            End If
                        End If
                    Next
                Next
            Next
            If Bypass.Count > 0 Then
                ' link to that wire then
                For Each F As VeltaNoWire In Bypass.List
                    ' Every qualifying wire found across all paths is linked to this connection,
                    ' not only the first one.
                    F.ImplementConnection(Me)
                Next
            Else
                ' in other case, create a new wire
                Dim F As VeltaNoWire = SourceCable.TopMostCable.GetAvailableCompatibleWire(Me)
                If Not F Is Nothing Then
                    F.ImplementConnection(Me)
                    Return True
                Else
                    ' A new wire is created only for a cable with a blank FilePath. For any other
                    ' cable that has no compatible wire, nothing is linked and the method still
                    ' reaches Return True.
                    If SourceCable.FilePath.Trim = "" Then
                        Dim WTT As String = "Wire"
                        If ForShield = True Then
                            WTT = "Shield"
                        End If
                        Dim W As New VeltaNoWire(SourceCable, WTT, Me, Nothing, False, False)
                    End If
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
        ' Callers get False after an exception above.
        Return True
    End Function

    Public Sub RemoveAssociatedWires()
        ' Runs once per associated wire and reads entry 0 on every pass, so each pass relies on
        ' UnlinkFrom having taken the previous first wire off the list.
        For I = Me.AssociatedWires.Count - 1 To 0 Step -1
            Dim W = TryCast(Me.AssociatedWires.List(0), VeltaNoWire)
            If Not W Is Nothing Then
                Me.UnlinkFrom(W)
                ' The wire is deleted only when no connection is left on it and its parent cable
                ' has a blank FilePath. Wires of cables with a file path are kept even when empty.
                If (W.AssociatedConnections.Count = 0) AndAlso (Not W.ParentCable Is Nothing) AndAlso (W.ParentCable.FilePath.Trim = "") Then
                    W.DeleteObject()
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Returns the dictionary of connections already handled, so callers can pass it back and the
    ''' same group is not processed twice. Non-cable, library and root connections, and a blocked
    ''' "UpdateCabling" status, all return the dictionary unchanged.
    ''' </summary>
    Public Function UpdateWires(Optional AlreadyUpdatedConnections As VeltaNoDictionary = Nothing, _
                                Optional ByVal SkipResetCashedValues As Boolean = False) As VeltaNoDictionary
        If AlreadyUpdatedConnections Is Nothing Then AlreadyUpdatedConnections = New VeltaNoDictionary
        If AlreadyUpdatedConnections.ContainsKey(Me.ID) Then Return AlreadyUpdatedConnections
        If Me.IsCableConnection = False Then
            Return AlreadyUpdatedConnections
        End If
        If Me.IsInLibrary = True Then Return AlreadyUpdatedConnections
        If Me.IsRootObject = True Then
            Return AlreadyUpdatedConnections
        End If
        If Me.Session.GetViewerStatusForFunctionCall("UpdateCabling", False, 1) > -1 Then Return AlreadyUpdatedConnections
        ' set variables
        Dim MCJList As New List(Of VeltaNoGraphicalObject)
        ' Every connection of the group is marked as updated before the represented-cable check,
        ' so a group with no cable is still skipped on later calls that share the dictionary.
        For Each Conn In VeltaNoConnectionGroup.GetConnectionGroup(Me, True).Connections
            AlreadyUpdatedConnections.Add(Conn)
            For Each OPR As VeltaNoOPR In Conn.GetConnectedOPRs(True).List
                Dim MCJ As VeltaNoMultiCoreCableJunction = TryCast(OPR, VeltaNoMultiCoreCableJunction)
                If Not MCJ Is Nothing Then
                    If MCJList.Contains(MCJ) = False Then
                        MCJList.Add(MCJ)
                    End If
                End If
            Next
        Next
        If Me.RepresentedCable Is Nothing Then
            Return AlreadyUpdatedConnections
        End If
        ' Sorting by sheet position fixes the order in which junctions send wire data into
        ' ImplementInCableV2, so the result does not depend on the order in which the OPRs were
        ' found.
        MCJList = VeltaNoGraphicalObject.SortGraphicalElementsByPositionOnSheet(MCJList)
        Dim ProcessedObjectsDict As New VeltaNoDictionary
        For Each MCJ As VeltaNoMultiCoreCableJunction In MCJList
            If Not ProcessedObjectsDict.ContainsKey(MCJ.ID) Then
                ProcessedObjectsDict.Add(MCJ)
                Dim ForwardingConnection As VeltaNoConnection = Nothing
                ' Only the first connection found at the junction's connection point is used; the
                ' loop exits right after forwarding it.
                For Each Conn In MCJ.ConnectionPoint.GetConnectedConnections(False)
                    ForwardingConnection = Conn.Value
                    ForwardingConnection.ImplementInCableV2(Me.RepresentedCable, AlreadyUpdatedConnections) ' forwards infos
                    Exit For
                Next
                If Not ForwardingConnection Is Nothing Then
                    ' flag all other connections
                    For Each OPR As VeltaNoOPR In MCJ.LinkedOPRs.List
                        If Not ProcessedObjectsDict.ContainsKey(OPR.ID) Then
                            ProcessedObjectsDict.Add(OPR)
                        End If
                    Next
                End If
            End If
            MCJ.ResetCashedValues()
        Next
        ' With SkipResetCashedValues False, the top-level parents of all junctions also drop their
        ' cached values after the junctions have been reset.
        If SkipResetCashedValues = False Then
            For Each MCJ As VeltaNoMultiCoreCableJunction In MCJList
                If Not MCJ.TopLevelParentGraphicalObject Is Nothing Then
                    MCJ.TopLevelParentGraphicalObject.ResetCashedValues
                End If
            Next
        End If
        Return AlreadyUpdatedConnections
    End Function

    Public Overrides ReadOnly Property IsNavigationalObject As Boolean
        Get
            ' Returns True only when the connection is linked to a cable.
            If Not Me.RepresentedCable Is Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Overrides Sub Navigate(Optional ByVal SourceBlock As VeltaNoGraphicalElement = Nothing)
        ' With a cable linked, navigation goes to the cable and passes this connection as the
        ' source; the base navigation runs only when no cable is linked.
        If Not Me.RepresentedCable Is Nothing Then
            Me.RepresentedCable.Navigate(Me)
            Exit Sub
        End If
        MyBase.Navigate(Me)
    End Sub

    Public Overrides Sub LinkWithGraphicalBlock(ByVal GraphicalBlockBlockToLinkWith As VeltaNoGraphicalBlock)
        If GraphicalBlockBlockToLinkWith Is Nothing Then Exit Sub
        Dim CCI As VeltaNoCableIndicator = TryCast(GraphicalBlockBlockToLinkWith, VeltaNoCableIndicator)
        Dim CON As VeltaNoConnection = TryCast(GraphicalBlockBlockToLinkWith, VeltaNoConnection)
        Dim NewRepresentedCable As VeltaNoCable = Nothing
        ' A cable indicator supplies the cable to link to. Another connection is refused with a
        ' message that offers a tutorial page in the browser. Any other block is ignored.
        Select Case True
            Case Not CCI Is Nothing
                NewRepresentedCable = CCI.RepresentedCable
            Case Not CON Is Nothing
                Dim Possibilities As New List(Of String)
                Possibilities.Add("Reach tutorial")
                Possibilities.Add("OK")
                If Me.Session.ShowMessage("You cannot link cable connections this way.  You should use off-page references.", Possibilities, MessageBoxIcon.Exclamation) = "Reach tutorial" Then
                    Dim sProcessInfo As System.Diagnostics.ProcessStartInfo = New ProcessStartInfo("https://tutorials.example/forums/all-tutorials/inserting-and-linking-page-references")
                    Process.Start(sProcessInfo)
                End If
                Exit Sub
            Case Else
                Exit Sub
        End Select
        If NewRepresentedCable Is Nothing Then Exit Sub
        Me.LinkWithCable(NewRepresentedCable)
    End Sub

    ''' <summary>
    ''' With no cable given, the user picks one in the explorer, narrowed by the root's "All Cables"
    ''' query when it exists; only the first selected item is used. An empty selection exits
    ''' quietly, and an item that is not a cable shows a message and exits.
    ''' </summary>
    Public Sub LinkWithCable(Optional ByVal CableToLinkWith As VeltaNoCable = Nothing, Optional ByVal RaiseRefresh As Boolean = True)
        If Not Me.IsCableConnection Then Exit Sub
        If CableToLinkWith Is Nothing Then
            Dim CEQRY As VeltaNoExplorerQuery = Nothing
            If Me.RootObject.ExplorerQueries.ContainsKey("All Cables") Then
                CEQRY = Me.RootObject.ExplorerQueries()("All Cables")
            End If
            Dim Lst = Me.Session.ActiveUI.ShowExplorer(Me.RootObject, VeltaNoInterfaces.VeltaNoViewSetups.NormalVeltaNoViewWithExplorerOpenedToActiveSheet, VeltaNoInterfaces.TreeViewSetups.CableTypeContextView, , CEQRY)
            If Lst Is Nothing Then Exit Sub
            If Lst.Count < 1 Then Exit Sub
            CableToLinkWith = TryCast(Lst(0), VeltaNoCable)
            If CableToLinkWith Is Nothing Then
                Me.Session.ActiveUI.ShowMessage("You must select a cable object.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        End If
        ' declare 
        Dim OldEquipotential = TryCast(Me.AssociatedEquipotential, VeltaNoCable)
        Dim IDG As VeltaNoConnectionGroup = VeltaNoConnectionGroup.GetConnectionGroup(Me)
        IDG.EnsureEquiptentialExists(CableToLinkWith)
        IDG.LinkAllConnectionsToEquipotential()
        If Not OldEquipotential Is Nothing Then
            If OldEquipotential.AssociatedConnections.Count = 0 AndAlso OldEquipotential.LinkedWorkBlocks.Count = 0 Then
                OldEquipotential.DeleteObject()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fixes the local geometry after the base enforcement: Position at (0,0) and Point1 at
    ''' (3000,0), so every connection is a horizontal segment 3000 units long in its own
    ''' coordinates. Missing X or Y properties are skipped, and exceptions are swallowed.
    ''' </summary>
    Public Overrides Sub EnforcePropertiesIDAndValues()
        MyBase.EnforcePropertiesIDAndValues()
        Try
            Dim CPrpX = TryCast(Me.Position.ExistingProperties("X"), VeltaNoProperty)
            If Not CPrpX Is Nothing Then Me.Position.ForceValueForProperties(CPrpX.Definition, "0")
            Dim CPrpY = TryCast(Me.Position.ExistingProperties("Y"), VeltaNoProperty)
            If Not CPrpY Is Nothing Then Me.Position.ForceValueForProperties(CPrpY.Definition, "0")
            Dim CPrpX2 = TryCast(Me.Point1.ExistingProperties("X"), VeltaNoProperty)
            If Not CPrpX2 Is Nothing Then Me.Point1.ForceValueForProperties(CPrpX2.Definition, "3000")
            Dim CPrpY2 = TryCast(Me.Point1.ExistingProperties("Y"), VeltaNoProperty)
            If Not CPrpY2 Is Nothing Then Me.Point1.ForceValueForProperties(CPrpY2.Definition, "0")
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Detaches every property in the cloned family of CurrentProperty from its parent; family
    ''' entries that are not properties, or that have no parent, are skipped.
    ''' </summary>
    Private Sub DeleteSibblingProperties(ByVal CurrentProperty As VeltaNoProperty, Optional ByVal DeleteCurrentPropertyAsWell As Boolean = False)
        For Each DP In CurrentProperty.GetClonedFamily(Nothing)
            Dim CC = TryCast(DP.Value, VeltaNoProperty)
            If Not CC Is Nothing Then
                If Not CC.Parent Is Nothing Then
                    CC.Parent.RemoveChildFromDataStructure(CC)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Enforcing again after the base reset keeps the fixed endpoint coordinates from being lost on
    ''' reset.
    ''' </summary>
    Public Overrides Sub ResetPropertyValues(ByVal ForSaveAs As Boolean)
        MyBase.ResetPropertyValues(ForSaveAs)
        Me.EnforcePropertiesIDAndValues()
    End Sub


    ''' <summary>
    ''' After the base copy, the associated equipotential and the oriented connection of each
    ''' connection point are also copied, unless they are already among the copied source objects.
    ''' This avoids duplicates when several connections share them. The equipotential is also
    ''' recorded as a secondary clipboard object.
    ''' </summary>
    Public Overrides Sub Copy(Optional ClearCopiedObjectList As Boolean = False, Optional ForceCTRLPressed As Boolean = False)
        MyBase.Copy(ClearCopiedObjectList, ForceCTRLPressed)
        If Not Me.AssociatedEquipotential Is Nothing Then
            If Me.Session.ClipBoard.CopiedObjets.CopiedSourceObjects.Contains(Me.AssociatedEquipotential) = False Then
                Me.AssociatedEquipotential.Copy(False, True)
                Me.Session.ClipBoard.SecondaryObjects.Add(Me.AssociatedEquipotential)
            End If
        End If
        For Each CP As VeltaNoConnectionPoint In Me.ConnectionPoints.List
            If Not CP.OrientedConnection Is Nothing Then
                If Me.Session.ClipBoard.CopiedObjets.CopiedSourceObjects.Contains(CP.OrientedConnection) = False Then
                    CP.OrientedConnection.Copy(False, True)
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Oriented connections are cut before the base cut runs, and are skipped when they are already
    ''' among the copied source objects.
    ''' </summary>
    Public Overrides Sub Cut(Optional ClearCopiedObjectList As Boolean = False, Optional ForceCTRLPressed As Boolean = False, Optional ResetFunctionCall As Boolean = True)
        For Each CP As VeltaNoConnectionPoint In Me.ConnectionPoints.List
            If Not CP.OrientedConnection Is Nothing Then
                If Me.Session.ClipBoard.CopiedObjets.CopiedSourceObjects.Contains(CP.OrientedConnection) = False Then
                    CP.OrientedConnection.Cut(False, True, True)
                End If
            End If
        Next
        MyBase.Cut(ClearCopiedObjectList, ForceCTRLPressed, ResetFunctionCall)
    End Sub

    ''' <summary>
    ''' Gives the ratio of the distance to Position over the sum of the distances to both ends. For
    ''' example, distances of 30 from Position and 90 from Point1 give 30/120 = 0.25, so values near
    ''' 0 are close to Position. An exception yields 0.
    ''' </summary>
    Public Function GetClosestRelativePosition(ByVal ReferencePoint As Point) As Single
        Try
            Dim LD1 As Double = VeltaNoGraphicalObject.GetDistanceBetweenPoints(Me.Position.AbsolutePosition(Me.TopLevelParentGraphicalElement), ReferencePoint)
            Dim LD2 As Double = VeltaNoGraphicalObject.GetDistanceBetweenPoints(Me.Point1.AbsolutePosition(Me.TopLevelParentGraphicalElement), ReferencePoint)
            Dim LD As Double = LD1 + LD2
            GetClosestRelativePosition = LD1 / LD
        Catch ex As Exception
            GetClosestRelativePosition = 0
        End Try
    End Function

    ''' <summary>
    ''' Builds every possible path through this connection. Connections are grouped at each end,
    ''' with the opposite endpoint passed in a dictionary, and this connection is added to every
    ''' near-end group, or forms a group of its own when there are none. Each far-end group is then
    ''' combined with each near-end group, so 2 near groups and 3 far groups give 6 paths. With no
    ''' far-end groups, the near-end groups are returned as they are. Returns an empty list if
    ''' either endpoint is not a connection point.
    ''' </summary>
    Public Function GetAvalaibleCableWirePaths() As List(Of VeltaNoDictionary)
        Dim LocalAvailableConnectionGroups As New List(Of VeltaNoDictionary)
        Dim LocalVeltaNoConnectionPoint_Current As VeltaNoConnectionPoint = TryCast(Position, VeltaNoConnectionPoint)
        Dim LocalVeltaNoConnectionPoint_Other As VeltaNoConnectionPoint = TryCast(Point1, VeltaNoConnectionPoint)
        If LocalVeltaNoConnectionPoint_Current Is Nothing OrElse LocalVeltaNoConnectionPoint_Other Is Nothing Then Return LocalAvailableConnectionGroups
        Dim CurrentPair As New VeltaNoDictionary
        CurrentPair.Add(Point1)
        Dim LinkedConnectionsGroupList As New List(Of VeltaNoDictionary)
        LocalVeltaNoConnectionPoint_Current.GetGroupedConnectionsForCableWire(CurrentPair, Nothing, LinkedConnectionsGroupList)
        Dim OtherGroupList As New List(Of VeltaNoDictionary)
        CurrentPair = New VeltaNoDictionary
        CurrentPair.Add(Me.Position)
        LocalVeltaNoConnectionPoint_Other.GetGroupedConnectionsForCableWire(CurrentPair, Nothing, OtherGroupList)
        If LinkedConnectionsGroupList.Count > 0 Then
            For Each CCG In LinkedConnectionsGroupList
                CCG.Add(Me)
            Next
        Else
            Dim CGR As New VeltaNoDictionary
            CGR.Add(Me)
            LinkedConnectionsGroupList.Add(CGR)
        End If
        If OtherGroupList.Count > 0 Then
            For Each OG In OtherGroupList
                For Each CLCTD In LinkedConnectionsGroupList
                    ' Each combination starts from a new dictionary built from the near-end group,
                    ' so the shared near-end groups are not changed while far-end connections are
                    ' added.
                    Dim LXD As New VeltaNoDictionary(CLCTD)
                    For LI = OG.Count - 1 To 0 Step -1
                        Dim CP = TryCast(OG.List(LI), VeltaNoConnection)
                        If Not CP Is Nothing Then
                            LXD.Add(CP)
                        End If
                    Next
                    LocalAvailableConnectionGroups.Add(LXD)
                Next
            Next
        Else
            LocalAvailableConnectionGroups = LinkedConnectionsGroupList
        End If
        Return LocalAvailableConnectionGroups
    End Function

    ''' <summary>
    ''' Returns an empty dictionary when Position is not a connection point, and also when an
    ''' exception occurs.
    ''' </summary>
    Public Function GetGroupedConnectionsForCableWire(ByVal ReferenceCableWire As VeltaNoWire, Optional ByRef ConnectedPorts As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        Try
            GetGroupedConnectionsForCableWire = New VeltaNoDictionary
            Dim LocalVeltaNoConnectionPoint As VeltaNoConnectionPoint = TryCast(Me.Position, VeltaNoConnectionPoint)
            If LocalVeltaNoConnectionPoint Is Nothing Then Exit Function
            Dim LinkedConnectionsGroupList As New List(Of VeltaNoDictionary)
            LocalVeltaNoConnectionPoint.GetGroupedConnectionsForCableWire(Nothing, Nothing, LinkedConnectionsGroupList)
        Catch ex As Exception
            GetGroupedConnectionsForCableWire = New VeltaNoDictionary
        End Try
    End Function

    ''' <summary>
    ''' Takes over the source connection's equipotential and links this connection to each of its
    ''' net branches with the "ImplementedBy" relation. Does nothing if the source or its
    ''' equipotential is missing.
    ''' </summary>
    Public Sub TransferAssociatedElements(ByVal SourceConnection As VeltaNoConnection)
        If SourceConnection Is Nothing OrElse SourceConnection.AssociatedEquipotential Is Nothing Then Exit Sub
        Me.AssociatedEquipotential = SourceConnection.AssociatedEquipotential
        For Each NetB As VeltaNoNetBranch In SourceConnection.AssociatedNetBranches.List
            Me.LinkWith(NetB, "ImplementedBy", Nothing, True)
        Next
    End Sub

    Public Sub ResetCashOnConnectedElements()
        Dim CP As VeltaNoConstructionPoint = Me.Position
        ' The loop runs exactly twice, first for Position and then for Point1, and exits after the
        ' second pass.
        Do
            ' The position index list of the top-level parent is rebuilt when it has no entry for
            ' this point, so the Item lookup below can find it.
            If Me.TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(CP.Index(Me.TopLevelParentGraphicalObject)) = False Then
                Me.TopLevelParentGraphicalObject.ListConnectionPointsByPosition(Me.TopLevelParentGraphicalObject.ConnectionPointList)
            End If
            Dim CPL = Me.TopLevelParentGraphicalObject.ConnectionPointPositionList.Item(CP.Index(Me.TopLevelParentGraphicalObject))
            For Each Connection As VeltaNoConnectionPoint In CPL.List
                If Not Connection.ParentWorkBlock Is Nothing Then
                    Connection.ParentWorkBlock.ResetCashedValues(True)
                End If
            Next
            If CP Is Me.Position Then
                CP = Me.Point1
            Else
                Exit Do
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Returns True only if at least one multi-core cable junction is connected and every wire on
    ''' the connections at those junctions is SourceWire. Finding any other wire returns False at
    ''' once, and having no junctions also returns False.
    ''' </summary>
    Public Function IsWireLinkCoherentWithLinkedMCJ(ByVal SourceWire As VeltaNoWire) As Boolean
        Dim OPRListReduced As New VeltaNoDictionary
        For Each OPR As VeltaNoOPR In Me.GetConnectedOPRs(False).List
            Dim MCJ As VeltaNoMultiCoreCableJunction = TryCast(OPR, VeltaNoMultiCoreCableJunction)
            If Not MCJ Is Nothing Then OPRListReduced.Add(MCJ)
        Next
        ' initial check
        For Each CMCJ As VeltaNoMultiCoreCableJunction In OPRListReduced.List
            ' Junctions without a connection point are skipped and cannot cause a False result.
            If CMCJ.ConnectionPoint Is Nothing Then Continue For
            For Each AlternateConnection As VeltaNoConnection In CMCJ.ConnectionPoint.GetConnectedConnections(False).Values
                For Each cwire As VeltaNoWire In AlternateConnection.LinkedWires.List
                    If Not cwire Is SourceWire Then
                        Return False
                    End If
                Next
            Next
        Next
        If OPRListReduced.Count > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Overridden with an empty body, so connections do nothing when asked to update the cabling
    ''' indicator over connections.
    ''' </summary>
    Public Overrides Sub UpdateCablingindicatorOverConnections()
    End Sub


    ''' <summary>
    ''' Decides, from the crossed connection's orientation, whether a crossing counts under the
    ''' library's symbol standard. Under IEC, only rotations of 90 or 270 count; under any other
    ''' standard, only 0 or 180. Without a library, the result is False.
    ''' </summary>
    Private Function ShouldCrossingBeListed(ByVal CrossedConnection As VeltaNoConnection) As Boolean
        If CrossedConnection Is Nothing OrElse Me.CurrentLibrary Is Nothing Then Return False
        Dim Rot As Single = CrossedConnection.Orientation(Me.TopLevelParentGraphicalElement)
        Select Case Me.CurrentLibrary.SymbolStandard
            Case VeltaNoLibrary.SymbolStandards.IEC
                If (Rot = 90) OrElse (Rot = 270) Then Return True
            Case Else
                If (Rot = 0) OrElse (Rot = 180) Then Return True
        End Select
        Return False
    End Function

    Private Function IsOnConnectionExtremity(ByVal AbsolutePositionToTest As Point) As Boolean
        Dim AP As Point = Me.AbsolutePosition(Me.TopLevelParentGraphicalObject)
        Dim AP2 As Point = Me.Point1.AbsolutePosition(Me.TopLevelParentGraphicalObject)
        ' Coordinates are divided by 10 and rounded with CInt, so points count as matching on a
        ' 10-unit grid. For example, (1234, 56) becomes (123, 6) and matches (1229, 58), which
        ' also becomes (123, 6).
        Dim AP1R As Point = New Point(CInt(AP.X / 10), CInt(AP.Y / 10))
        Dim AP2R As Point = New Point(CInt(AP2.X / 10), CInt(AP2.Y / 10))
        Dim APTTR As Point = New Point(CInt(AbsolutePositionToTest.X / 10), CInt(AbsolutePositionToTest.Y / 10))
        ' True when the tested point matches either end after rounding.
        If Not (AP1R.Equals(APTTR) = False AndAlso AP2R.Equals(APTTR) = False) Then
            Return True
        End If
        Return False
    End Function

    Public Overrides Sub RaiseEvent_ObjectChildrenChanged()
        If Me.IsValid(False) = False Then Exit Sub
        If Me.Position Is Nothing Then Exit Sub
        ' validate that object has not been copied in clipboard first
        If Point1.StoredPosition.IsEmpty = True Then
            Me.DeleteObject(True, True, False, False)
        End If
        MyBase.RaiseEvent_ObjectChildrenChanged()
    End Sub

    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As IVeltaNoValueHolder = Nothing)
        Dim LProp = TryCast(ValueHolder, VeltaNoProperty)
        If Not LProp Is Nothing Then
            ' Property names are compared after trimming and upper-casing, so case and surrounding
            ' spaces do not matter.
            Select Case LProp.Name.Trim.ToUpper
                Case "Text offset".Trim.ToUpper
                    ' A negative text offset is clamped to 0.
                    If Me.TextOffSet < 0 Then
                        Me.TextOffSet = 0
                    End If
                Case "Work object class".Trim.ToUpper
                    If Not Me.EquipotentialClass Is Nothing Then
                        ' A class that is not under "Net" is rejected: the change is undone and
                        ' the base handler is skipped.
                        If Me.EquipotentialClass.IsSubClassOf("Net", True) = False Then
                            Me.Session.ShowMessage("Only net classes can be associated to a connection.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Me.Session.Undo(True)
                            Exit Sub
                        End If
                    End If
            End Select
        End If
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
    End Sub

End Class
