' Works out what a schematic connection touches, removes it along with what depends on it, and
' sets up its ribbon commands. Port and OPR lookups both find neighbours by looking up each of
' this connection's points in the top-level parent's position list, which groups connection points
' by their position index. DeleteObject uses that lookup to remove anchored OPRs before the base
' deletion, and afterwards refreshes the cached values of work blocks at a harness's two ends.
' GetRibbonTemplate builds on the base template with item keys that ExecuteFunctionCall later
' dispatches on; ProcessWires handles the wire renumbering command for whole connection groups.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Drawing
Imports WW
Imports RalraRia

Partial Public Class VeltaNoConnection
    Inherits VeltaNoGraphicalBlock
    Implements IVeltaNoConnectionPointCarrier

    ''' <summary>
    ''' Collects the ports of work blocks that sit at any of this connection's points, plus the
    ''' ports of flow-through junctions bridged to them. Pass an existing dictionary to add to it
    ''' across several connections; the same instance is returned, so one built over many calls ends
    ''' up holding the union of all results.
    ''' </summary>
    Public Function GetConnectedWorkObjectPorts(Optional ByVal CurrentlyConnectedPorts As VeltaNoDictionary = Nothing, Optional ByVal SkipBridgedJunctions As Boolean = False) As VeltaNoDictionary
        If CurrentlyConnectedPorts Is Nothing Then
            CurrentlyConnectedPorts = New VeltaNoDictionary
        End If
        Dim ConnectionPointCounter As Integer = 0
        For Each ConnectionPoint As VeltaNoConnectionPoint In Me.ConnectionPoints.List
            ' The position list is keyed by position index, so every connection point drawn at the
            ' same spot on the sheet comes back, whichever object owns it. A missing key gives
            ' Nothing, which is skipped.
            Dim ConnectionPointsAtIndex As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList(ConnectionPoint.Index(TopLevelParentGraphicalElement))
            If ConnectionPointsAtIndex IsNot Nothing Then
                For Each CurrentConnectionPoint As VeltaNoConnectionPoint In ConnectionPointsAtIndex.List
                    If CurrentConnectionPoint.ParentWorkBlock IsNot Nothing Then
                        If CurrentConnectionPoint.RepresentedConnectionPort IsNot Nothing Then
                            ' Checking by port ID keeps each port to a single entry, even when
                            ' several of this connection's points land on the same block.
                            If CurrentlyConnectedPorts.ContainsKey(CurrentConnectionPoint.RepresentedConnectionPort.ID) = False Then
                                CurrentlyConnectedPorts.Add(CurrentConnectionPoint.RepresentedConnectionPort, "")
                                If SkipBridgedJunctions = False Then
                                    ' A port whose parent is a terminal junction may be bridged to
                                    ' other junctions. Any flow-through member of that bridge
                                    ' family counts as connected too, so its first two ports are
                                    ' added.
                                    Dim ParentTerminalJunction As VeltaNoTerminalJunction = TryCast(CurrentConnectionPoint.RepresentedConnectionPort.Parent(False), VeltaNoTerminalJunction)
                                    If ParentTerminalJunction IsNot Nothing Then
                                        If ParentTerminalJunction.IsBridged(True) Then
                                            For Each CurrentTerminalJunction As VeltaNoTerminalJunction In ParentTerminalJunction.GetBridgeFamily(Nothing).List
                                                If CurrentTerminalJunction.FlowThrough = True Then
                                                    CurrentlyConnectedPorts.Add(CurrentTerminalJunction.ConnectionPorts.List(0), "")
                                                    CurrentlyConnectedPorts.Add(CurrentTerminalJunction.ConnectionPorts.List(1), "")
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Next
        Return CurrentlyConnectedPorts
    End Function
    ''' <summary>
    ''' Finds the OPRs that have a connection point at one of this connection's positions. By
    ''' default, an OPR is kept only when the point found is its own main ConnectionPoint. With
    ''' ApplyToAllConnectionPoint set, an OPR touching at any of its points qualifies.
    ''' </summary>
    Public Function GetConnectedOPRs(Optional ByVal ApplyToAllConnectionPoint As Boolean = False) As VeltaNoDictionary
        Dim Value As New VeltaNoDictionary
        Dim ConnectionPointCounter As Integer = 0
        For Each ConnectionPoint As VeltaNoConnectionPoint In Me.ConnectionPoints.List
            Dim ConnectionPointsAtIndex As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList(ConnectionPoint.Index(TopLevelParentGraphicalElement))
            If ConnectionPointsAtIndex IsNot Nothing Then
                For Each CurrentConnectionPoint As VeltaNoConnectionPoint In ConnectionPointsAtIndex.List
                    If CurrentConnectionPoint.ParentOPR IsNot Nothing Then
                        If ApplyToAllConnectionPoint = True OrElse CurrentConnectionPoint.ParentOPR.ConnectionPoint Is CurrentConnectionPoint Then
                            Value.Add(CurrentConnectionPoint.ParentOPR, "")
                        End If
                    End If
                Next
            End If
        Next
        Return Value
    End Function

    ''' <summary>
    ''' Gives back a list holding zero or one item, so callers can loop over it without checking for
    ''' Nothing.
    ''' </summary>
    Public Function GetEquipotential() As System.Collections.Generic.List(Of VeltaNoObject)
        Dim Value As New System.Collections.Generic.List(Of VeltaNoObject)
        If AssociatedEquipotential IsNot Nothing Then
            Value.Add(AssociatedEquipotential)
        End If
        Return Value
    End Function
    Public Overrides Sub SetPositionedGraphicsPath(ByVal Purpose As VeltaNoPhantomDrawingObjects.Purposes)
        ' The path is cloned at scale 1.0, so the scaling, rotation and translation below change a
        ' copy and leave the connection's own path untouched.
        Dim TemporaryConnectionPath As GraphicsPath = DirectCast(Me.GetConnectionPath(1.0F).Clone, GraphicsPath)

        Dim TotalRotationAngle As Integer = Me.GetCombinedAngles(Me.GetNaturalGraphicalContext(Nothing, Nothing), False)
        Dim BasePosition As Point = Me.Position(TopLevelParentGraphicalElement, False, True, 0)
        Dim TotalScaling As Single
        ' Combined scales are read only when the connection has a graphical parent. Otherwise
        ' TotalScaling keeps the default Single value.
        If ParentGraphicalElement IsNot Nothing Then TotalScaling = Me.GetCombinedScalesEx(False)

        ' The path, now transformed into top-level coordinates, is handed to the top-level
        ' element's watermark drawing objects under the given purpose.
        TopLevelParentGraphicalElement.WatermarkDrawingObjects.AddPathIfNeeded(Me.GetScaledAndTranslatedPath(TemporaryConnectionPath, TotalScaling, 1.0F, TotalRotationAngle, BasePosition, New Point(0, 0)), Purpose)
    End Sub

    ''' <summary>
    ''' Returns the distinct equipotentials of the given connections, ordered by where each
    ''' connection sits: page first, then its top-left position on that page. Nothing is returned
    ''' when the work object has no root, because the page list comes from that root.
    ''' </summary>
    Public Shared Function GetGraphicallySortedEquipotentials(ByVal ReferencedWorkObject As VeltaNoWorkObject, ByVal ConnectionList As System.Collections.Generic.List(Of VeltaNoConnection)) As VeltaNoDictionary
        If ReferencedWorkObject.RootWorkObject Is Nothing Then Return Nothing
        Dim Pages As VeltaNoDictionary = ReferencedWorkObject.RootWorkObject.GetTopLevelGraphicalObjects(Nothing)
        Dim ConnectionSortingIndex As New System.Collections.Generic.List(Of VeltaNoConnectionSortingIndex)
        For Each CurrentConnection As VeltaNoConnection In ConnectionList
            ConnectionSortingIndex.Add(New VeltaNoConnectionSortingIndex(CurrentConnection, Pages))
        Next
        Dim GlobalMaxPageLength As Integer = 0
        Dim GlobalMaxFormatedIndexLength As Integer = 0
        Dim GlobalEquipotentialCounter As Integer = 0

        For Each CurrentConnectionSortingIndex As VeltaNoConnectionSortingIndex In ConnectionSortingIndex
            ' The first pass finds the longest page index string, which the next pass pads every
            ' page index up to.
            If CurrentConnectionSortingIndex.PageIndex.Length > GlobalMaxPageLength Then GlobalMaxPageLength = CurrentConnectionSortingIndex.PageIndex.Length
        Next
        For Each CurrentConnectionSortingIndex As VeltaNoConnectionSortingIndex In ConnectionSortingIndex
            ' Left-padding with zeros makes string order follow page order. For example, with
            ' pages "7" and "12", the longest length is 2, so "7" becomes "07" and sorts before
            ' "12" instead of after it.
            Dim NumberOfZeroesToAdd As Integer = GlobalMaxPageLength - CurrentConnectionSortingIndex.PageIndex.Length
            Dim PreliminaryFormatedPageIndex As String = New String("0"c, NumberOfZeroesToAdd)
            Dim NewFormatedPageIndex As String = PreliminaryFormatedPageIndex & CurrentConnectionSortingIndex.PageIndex
            CurrentConnectionSortingIndex.FinalIndex = NewFormatedPageIndex & CurrentConnectionSortingIndex.TopLeftPosition.Index(CurrentConnectionSortingIndex.CurrentConnection.TopLevelParentGraphicalElement)
        Next

        'So at index is not necessary indexing by number of connection but instead by position at the sheet
        Dim TemporaryConnectionsHolder As New System.Collections.Generic.SortedList(Of String, System.Collections.Generic.List(Of VeltaNoConnection))


        Dim FinalSorting As New VeltaNoDictionary
        For Each CurrentConnectionSortingIndex As VeltaNoConnectionSortingIndex In ConnectionSortingIndex
            Dim CorrespondingListOfConnectionsAtSameIndex As System.Collections.Generic.List(Of VeltaNoConnection) = Nothing
            If TemporaryConnectionsHolder.ContainsKey(CurrentConnectionSortingIndex.FinalIndex) Then
                CorrespondingListOfConnectionsAtSameIndex = TemporaryConnectionsHolder(CurrentConnectionSortingIndex.FinalIndex)
            Else
                CorrespondingListOfConnectionsAtSameIndex = New System.Collections.Generic.List(Of VeltaNoConnection)
                TemporaryConnectionsHolder.Add(CurrentConnectionSortingIndex.FinalIndex, CorrespondingListOfConnectionsAtSameIndex)
            End If
            CorrespondingListOfConnectionsAtSameIndex.Add(CurrentConnectionSortingIndex.CurrentConnection)
        Next

        For Each CurrentConnectionList As System.Collections.Generic.KeyValuePair(Of String, System.Collections.Generic.List(Of VeltaNoConnection)) In TemporaryConnectionsHolder
            ' Only the first connection stored under each key speaks for that position; any later
            ' connections at the same key are not looked at.
            Dim TopLefMostConnection As VeltaNoConnection = CurrentConnectionList.Value(0)
            ' An equipotential goes in only the first time it is met, at its earliest key.
            ' Connections without an equipotential add nothing.
            If TopLefMostConnection.AssociatedEquipotential IsNot Nothing AndAlso FinalSorting.ContainsKey(TopLefMostConnection.AssociatedEquipotential.ID) = False Then
                FinalSorting.Add(TopLefMostConnection.AssociatedEquipotential, "")
            End If
        Next
        Return FinalSorting

    End Function

    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional DeleteFromCutOperation As Boolean = False)
        ' A cut keeps the equipotential and child work blocks so they can come back on paste. A
        ' real delete removes them. The equipotential goes only when its AssociatedConnections
        ' count is 1, meaning no other connection still uses it.
        If DeleteFromCutOperation = False Then
            Dim CorrespondingEquipotential As VeltaNoEquipotential = Me.AssociatedEquipotential
            If CorrespondingEquipotential IsNot Nothing Then
                If CorrespondingEquipotential.AssociatedConnections.Count = 1 Then
                    CorrespondingEquipotential.DeleteObject(RaiseRefresh, False, False, False)
                End If
            End If
            For Each CurrentWorkBlock As VeltaNoWorkBlock In Me.ChildrenWorkBlocks.List
                CurrentWorkBlock.DeleteObject(True, False, False, False)
            Next
        End If


        ' During a session-wide connection update or a connection type replacement, the OPRs and
        ' harness accessories tied to this connection are kept. In every other case they are
        ' deleted with it.
        If Session.UpdateConnectionsInProgress OrElse ReplacingConnectionType = True Then
        Else
            'We collect all the opr
            For Each CurrentOPR As VeltaNoOPR In Me.GetConnectedOPRs(False).List
                CurrentOPR.DeleteObject(True, False, False, False)
            Next
        End If

        If Session.UpdateConnectionsInProgress OrElse ReplacingConnectionType = True Then
        Else
            For Each CurrentHarnessAccessoryBlock As VeltaNoHarnessAccessoryBlock In Me.GetOverlappingHarnessAccessories.List
                CurrentHarnessAccessoryBlock.DeleteObject(True, False, False, False)
            Next
        End If

        Dim InitialPositionConnectionPoints As New VeltaNoDictionary
        Dim EndConnectionPoints As New VeltaNoDictionary
        ' For a harness, the connection points at the start (Position) and end (Point1) are
        ' captured before the base deletion, so their work blocks can be refreshed once it is
        ' done.
        If Me.IsHarness = True Then
            ' When a position is missing from the list, the list is rebuilt from all connection
            ' points before indexing, so the lookup that follows finds the key.
            If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(Position.Index(TopLevelParentGraphicalObject)) = False Then
                TopLevelParentGraphicalObject.ListConnectionPointsByPosition(TopLevelParentGraphicalObject.ListAllConnectionPoints(Nothing))
            End If
            InitialPositionConnectionPoints = TopLevelParentGraphicalObject.ConnectionPointPositionList(Position.Index(TopLevelParentGraphicalObject))

            If TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(Point1.Index(TopLevelParentGraphicalObject)) = False Then
                TopLevelParentGraphicalObject.ListConnectionPointsByPosition(TopLevelParentGraphicalObject.ListAllConnectionPoints(Nothing))
            End If

            EndConnectionPoints = TopLevelParentGraphicalObject.ConnectionPointPositionList(Point1.Index(TopLevelParentGraphicalObject))
        End If

        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)

        ' Both dictionaries are empty unless this is a harness, so these loops then do nothing.
        For Each CurrentConnectionPoint As VeltaNoConnectionPoint In InitialPositionConnectionPoints.List
            If CurrentConnectionPoint.ParentWorkBlock IsNot Nothing Then
                CurrentConnectionPoint.ParentWorkBlock.ResetCashedValues(True, Nothing)
            End If
        Next
        For Each CurrentConnectionPoint As VeltaNoConnectionPoint In EndConnectionPoints.List
            If CurrentConnectionPoint.ParentWorkBlock IsNot Nothing Then
                CurrentConnectionPoint.ParentWorkBlock.ResetCashedValues(True, Nothing)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the harness accessory blocks under the same graphical parent whose ParentConnection
    ''' is this connection. It is empty when there is no parent, and it is also replaced by an empty
    ''' dictionary if any exception is thrown while scanning.
    ''' </summary>
    Private Function GetOverlappingHarnessAccessories() As VeltaNoDictionary
        Dim Value As New VeltaNoDictionary
        Try
            If Me.ParentGraphicalObject Is Nothing Then Return Value
            For Each CurrentWorkBlock As VeltaNoHarnessAccessoryBlock In Me.ParentGraphicalObject.ChildrenHarnessAccessoryBlocks.List
                If CurrentWorkBlock.ParentConnection Is Me Then Value.Add(CurrentWorkBlock, "")
            Next
        Catch ex As Exception
            Value = New VeltaNoDictionary
        End Try

        Return Value
    End Function

    ''' <summary>
    ''' Adds connection items on top of whatever the base template supplies. Each item's
    ''' function-call key is what ExecuteFunctionCall switches on when the user picks it. All tabs,
    ''' sections and items go through GetOrCreate calls, so a name that is asked for twice names the
    ''' same target.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate

        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        Dim HomeTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        Dim OpenViewSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("OpenView", "")
        Dim Item7 As VeltaNoRibbonItem = OpenViewSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, False, "ExploreBlock", VeltaNoRibbonItem.Sizes.Medium, "Explore connection", Me, cstExploreConnection, True, False, Nothing, False, "")
        ' The label uses the class name of the first associated net branch when it has one, and
        ' otherwise falls back to "Net branch".
        If Me.AssociatedNetBranches.Count > 0 Then
            Dim NetBranchClassName As String = "Net branch"
            Dim CorrespondingNetBranch As VeltaNoNetBranch = TryCast(Me.AssociatedNetBranches.List(0), VeltaNoNetBranch)
            If CorrespondingNetBranch IsNot Nothing Then
                If CorrespondingNetBranch.Class IsNot Nothing Then NetBranchClassName = CorrespondingNetBranch.Class.Name
            End If
            Dim ExploreNetBranchPow1 As VeltaNoRibbonItem = OpenViewSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, False, cstExploreNetBranch, VeltaNoRibbonItem.Sizes.Medium, "Explore " & NetBranchClassName, Me, cstExploreNetBranch, True, False, Nothing, False, "")
        End If

        ' Schematic tools and selected-item renumbering are offered only for connections outside
        ' the library.
        If IsInLibrary = False Then

            Dim SchematicToolTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Schematic tools")
            Dim ConnectionFeaturesSection As VeltaNoRibbonTabSection = SchematicToolTab.GetOrCreateSection("Connection features", "")
            Dim Item8 As VeltaNoRibbonItem = ConnectionFeaturesSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "ShowEquipotentialNumber", VeltaNoRibbonItem.Sizes.Large, "Show or hide connection number", Me, cstShowOrHideConnectionNumber, True, False, Nothing, False, "")
            Dim Item3 As VeltaNoRibbonItem = ConnectionFeaturesSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "HideCablingInfo", VeltaNoRibbonItem.Sizes.Large, "Show or hide cabling information", Me, cstShowOrHideCablingInfo, True, False, Nothing, False, "")

            Dim RenumberingSchematicTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")
            Dim RenumberingSchematicTabSection As VeltaNoRibbonTabSection = RenumberingSchematicTab.GetOrCreateSection("Selected Items renumbering process", "")
            Dim RenumberWireConnection As VeltaNoRibbonItem = RenumberingSchematicTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "SelectedRenumberWires", VeltaNoRibbonItem.Sizes.Large, "Wire renumbering/processing on selected connections", Me, cstProcessWiresForConnectionGroup, True, False, Nothing, False, "Selected wire renumbering/processing")
        End If

        Dim ConnectionToolsTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Connection tools")

        Dim GeneralToolsSection As VeltaNoRibbonTabSection = ConnectionToolsTab.GetOrCreateSection("General tools", "")
        Dim Item1 As VeltaNoRibbonItem = GeneralToolsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "SettingLarge", VeltaNoRibbonItem.Sizes.Large, "Explore connection properties", Me, cstExploreConnectionProperties, True, False, Nothing, False, "")
        Dim Item12 As VeltaNoRibbonItem = GeneralToolsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "ConnectonTextSettings", VeltaNoRibbonItem.Sizes.Large, "Set connection text properties", Me, cstSetConnectionTextProperties, True, False, Nothing, False, "")
        ' The numbering format item appears only when the connection has an equipotential class.
        If Me.EquipotentialClass IsNot Nothing Then
            Dim Item13 As VeltaNoRibbonItem = GeneralToolsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "SetNumberingFormat", VeltaNoRibbonItem.Sizes.Large, "Set numbering format", Me, cstSetConnectionNumberingFormat, True, False, Nothing, False, "")
        End If
        If Me.IsInLibrary = False Then

            Dim ReplaceSection As VeltaNoRibbonTabSection = ConnectionToolsTab.GetOrCreateSection("Replace", "")
            Dim ReplaceConnectionType As VeltaNoRibbonItem = ReplaceSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "ReplaceConnectioinType", VeltaNoRibbonItem.Sizes.Large, "Replace connection type.", Me, cstReplaceConnectionType, True, False, Nothing, False, "")

        End If
        If Me.IsCableConnection Then
            Dim CableProcessSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Process functions", "")
            Dim CreateItem As VeltaNoRibbonItem = CableProcessSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "ProcessCabling", VeltaNoRibbonItem.Sizes.Large, "Update cabling", Me, "UpdateCabling", True, False, Nothing, False, "")

            If Me.EquipotentialClass IsNot Nothing Then
                Dim CataloguePartSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Part features", "")
                Dim AssignFromCatalogue As VeltaNoRibbonItem = CataloguePartSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "CatalogueLarge", VeltaNoRibbonItem.Sizes.Large, "Assign from catalogue", Me, cstAssignFromCatalogue, True, False, Nothing, False, "")
            End If
        End If
        ' Cable connections with an equipotential class and connections with net branches both ask
        ' for the same "Part features" section and the same "CatalogueLarge" item.
        If Me.AssociatedNetBranches.Count > 0 Then
            Dim CataloguePartSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Part features", "")
            Dim AssignFromCatalogue As VeltaNoRibbonItem = CataloguePartSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "CatalogueLarge", VeltaNoRibbonItem.Sizes.Large, "Assign from catalogue", Me, cstAssignFromCatalogue, True, False, Nothing, False, "")

        End If

        If Me.AssociatedWires(Nothing).Count > 0 Then
            ' Cable wire renumbering is offered when the first associated wire belongs to a cable.
            ' That item's target is the cable, not this connection, so the call is carried out by
            ' the cable.
            Dim CorrespondingCableWire As VeltaNoWire = TryCast(Me.AssociatedWires(Nothing).List(0), VeltaNoWire)
            If CorrespondingCableWire IsNot Nothing AndAlso CorrespondingCableWire.ParentCable IsNot Nothing Then
                Dim CableRenumberingTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")
                CableRenumberingTab.MaxLargeItemsPerColumn = 1
                Dim CableRenumbering As VeltaNoRibbonTabSection = CableRenumberingTab.GetOrCreateSection("Cable wire renumbering", "")

                Dim RenumberCableWire As VeltaNoRibbonItem = CableRenumbering.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, "RenumberCableWires", VeltaNoRibbonItem.Sizes.Large, "Renumber cable wires", CorrespondingCableWire.ParentCable, "RenumberCableWires", False, False, Nothing, False, "")

            End If
        End If

        Dim TutorialSection As VeltaNoRibbonTabSection = ConnectionToolsTab.GetOrCreateSection("Tutorial", "")
        TutorialSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "Tutorial", VeltaNoRibbonItem.Sizes.Large, "Access the Connection tools tutorial", Me, cstAccessConnectionToolsTutorial, False, False, Nothing, False, "")
        Return UIMenuAndRibbonTemplate

    End Function

    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        ' Routes a ribbon item's FunctionCall key to its handler. Most editing commands sit
        ' between InitialiseUserFunctionCall and CloseUserFunctionCall under the same key. Unknown
        ' keys go to the base class.
        Select Case RibbonItem.FunctionCall
            Case cstExploreConnection
                MyBase.Explore("")
            Case cstExploreNetBranch
                Me.ExploreNetBranches()
            Case cstShowOrHideConnectionNumber
                Me.InitialiseUserFunctionCall(cstShowOrHideConnectionNumber, True)
                Me.ShowOrHideConnectionNumber(RibbonItem)
                Me.CloseUserFunctionCall(cstShowOrHideConnectionNumber, False)
            Case cstShowOrHideCablingInfo
                Me.InitialiseUserFunctionCall(cstShowOrHideCablingInfo, True)
                Me.ShowOrHideCablingInfo(RibbonItem)
                Me.CloseUserFunctionCall(cstShowOrHideCablingInfo, False)

            Case cstShowOrHideConnectionDirection
                Me.InitialiseUserFunctionCall(cstShowOrHideConnectionDirection, True)
                Me.ShowOrHideConnectionDirection(RibbonItem)
                Me.CloseUserFunctionCall(cstShowOrHideConnectionDirection, False)
            Case cstRenumber
                Me.InitialiseUserFunctionCall(cstShowOrHideConnectionNumber, True)
                Me.RenumberEquipotential()
                Me.CloseUserFunctionCall(cstShowOrHideConnectionNumber, False)
            Case cstExploreConnectionProperties
                Me.ExploreConnectionProperties()
            Case cstSetConnectionType
                Me.SetConnectionType()
            Case cstSetConnectionTextProperties
                Me.SetConnectionTextProperties()
            Case cstSetConnectionNumberingFormat
                Me.SetConnectionNumberingFormat()
            Case "UpdateCabling"
                ' Here the work runs only when InitialiseUserFunctionCall returns True. If it does
                ' not, both the wire update and the closing call are skipped.
                If Me.InitialiseUserFunctionCall("UpdateCabling", True) = True Then
                    Me.UpdateWires(Nothing, False)
                    Me.CloseUserFunctionCall("UpdateCabling", True)
                End If
            Case cstAccessConnectionToolsTutorial
                Me.AccessConnectionToolsTutorial()
            Case cstAssignFromCatalogue
                Me.InitialiseUserFunctionCall(cstAssignFromCatalogue, True)
                Me.MultipleAssignFromCatalogue()
                Me.CloseUserFunctionCall(cstAssignFromCatalogue, True)
            Case cstReplaceConnectionType
                Me.InitialiseUserFunctionCall(cstReplaceConnectionType, True)
                Me.ReplaceConnectionType()
                Me.CloseUserFunctionCall(cstReplaceConnectionType, True)
            ' Like UpdateCabling, wire processing and its closing call depend on initialisation
            ' succeeding.
            Case cstProcessWiresForConnectionGroup
                If Me.InitialiseUserFunctionCall(cstProcessWiresForConnectionGroup, True) Then
                    Me.ProcessWires()
                    Me.CloseUserFunctionCall(cstProcessWiresForConnectionGroup, False)

                End If

            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, False)
        End Select
    End Sub

    ''' <summary>
    ''' Renumbers and processes wires for every connection group that the chosen connections belong
    ''' to. Without an active UI, only this connection is used. With one, every selected connection
    ''' is used instead, and this connection is included only if it is itself selected.
    ''' </summary>
    Private Sub ProcessWires()
        Dim ConnectionsToRecalculateEquipotential As New VeltaNoDictionary
        If Me.Session.ActiveUI Is Nothing Then
            ConnectionsToRecalculateEquipotential.Add(Me, "")
        Else
            For Each Selectable As IVeltaNoUIItem In Me.Session.ActiveUI.SelectedVeltaNoUIItems.InnerList
                Dim CorrespondingConnection As VeltaNoConnection = TryCast(Selectable.SourceVeltaNoObject, VeltaNoConnection)
                If CorrespondingConnection IsNot Nothing Then
                    ConnectionsToRecalculateEquipotential.Add(CorrespondingConnection, "")
                End If
            Next
        End If
        ' Several selected connections can belong to the same group. The HashSet makes sure each
        ' group is processed once.
        Dim ListOfConnectionGroups As New HashSet(Of VeltaNoConnectionGroup)

        For Each CurrentConnection As VeltaNoConnection In ConnectionsToRecalculateEquipotential.List
            Dim CurrentConnectionGroup As VeltaNoConnectionGroup = VeltaNoConnectionGroup.GetConnectionGroup(CurrentConnection, True, False)
            If CurrentConnectionGroup IsNot Nothing Then
                If ListOfConnectionGroups.Contains(CurrentConnectionGroup) = False Then ListOfConnectionGroups.Add(CurrentConnectionGroup)
            End If
        Next

        For Each CurrentConnectionGroup As VeltaNoConnectionGroup In ListOfConnectionGroups
            ' The equipotential is ensured before the Net is read, so the Nothing check below sees
            ' the group as it stands after that step.
            CurrentConnectionGroup.EnsureEquiptentialExists(Nothing, Nothing)
            If CurrentConnectionGroup.Net IsNot Nothing Then
                ' A net is renumbered only when its work ID is not frozen and its root work
                ' object's ModifyBuiltSystem is False. Net branch processing still runs for every
                ' group either way.
                If CurrentConnectionGroup.Net.WorkIDFrozen = False AndAlso CurrentConnectionGroup.Net.RootWorkObject.ModifyBuiltSystem = False Then
                    CurrentConnectionGroup.Net.Renumber(Nothing, Nothing)
                End If
            End If
            CurrentConnectionGroup.ProcessNetBranches()
        Next

    End Sub

End Class
