' Keeps a work object's per-type child caches in step as children are added, removed or replaced,
' and clears derived caches when a property definition changes. It also binds the connection
' points of a linked work block to this object's connection ports and port groups. Each per-type
' cache is updated only while it holds a collection, and a cache that is Nothing stays Nothing.
' Every child add or remove resets the cached values of each child layout instance and clears
' _CashedSubElementsToLayout, and adding or removing a child work object clears the root work
' object's BomCashes. The remaining functions walk ChildrenWorkObjects recursively, passing one
' accumulator dictionary through every call and returning it.
Partial Public Class VeltaNoWorkObject
    Inherits VeltaNoObject

#Region " Cashes "
    ''' <summary>
    ''' The base class updates its own caches first. The object is then tested against every cache
    ''' type in turn, so one object can land in several caches; a splice junction port group, for
    ''' example, goes into both the port group cache and the splice junction cache. Each Add is
    ''' guarded by ContainsKey on the object's ID, so adding the same child twice leaves a single
    ''' entry.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)

        If _CashedExistingProperties IsNot Nothing Then
            Dim prop As VeltaNoProperty = TryCast(AddedObject, VeltaNoProperty)
            If prop IsNot Nothing Then
                ' Properties are keyed by their definition's CleanName, not by ID. A property with
                ' no definition, or one whose clean name is already cached, cannot be stored under
                ' a unique key, so the object's cached values are reset instead.
                If prop.Definition IsNot Nothing AndAlso (Not _CashedExistingProperties.ContainsKey(prop.Definition.CleanName)) Then
                    _CashedExistingProperties.Add(prop, prop.Definition.CleanName)
                Else
                    ResetCashedValues(False, Nothing)
                End If
            End If
        End If

        ' The list item cache has no Nothing guard. Any added list item becomes the cached block
        ' and is marked as cached, replacing whichever list item was cached before.
        Dim ListItem As VeltaNoListItem = TryCast(AddedObject, VeltaNoListItem)
        If ListItem IsNot Nothing Then
            _CashedListItemBlock = ListItem
            _ListItemBlockCashed = True
        End If


        If _CashedConnectionPorts IsNot Nothing Then
            Dim Port As VeltaNoConnectionPort = TryCast(AddedObject, VeltaNoConnectionPort)
            If Port IsNot Nothing AndAlso (Not _CashedConnectionPorts.ContainsKey(Port.ID)) Then _CashedConnectionPorts.Add(Port, "")
        End If

        If _CashedConnectionPortGroups IsNot Nothing Then
            Dim PortGroup As VeltaNoConnectionPortGroup = TryCast(AddedObject, VeltaNoConnectionPortGroup)
            If PortGroup IsNot Nothing AndAlso (Not _CashedConnectionPortGroups.ContainsKey(PortGroup.ID)) Then _CashedConnectionPortGroups.Add(PortGroup, "")
        End If

        If _CashedChildrenGraphicalObjects IsNot Nothing Then
            Dim GraphObj As VeltaNoGraphicalObject = TryCast(AddedObject, VeltaNoGraphicalObject)
            If GraphObj IsNot Nothing AndAlso (Not _CashedChildrenGraphicalObjects.ContainsKey(GraphObj.ID)) Then _CashedChildrenGraphicalObjects.Add(GraphObj, "")
        End If

        If _CashedChildrenIOs IsNot Nothing Then
            Dim WireIO As VeltaNoPLCIO = TryCast(AddedObject, VeltaNoPLCIO)
            If WireIO IsNot Nothing AndAlso (Not _CashedChildrenIOs.ContainsKey(WireIO.ID)) Then _CashedChildrenIOs.Add(WireIO, "")
        End If
        ' Layouts go into _ChildrenLayouts, and only while that collection exists.
        Dim AddedLayout As VeltaNoLayoutBlock = TryCast(AddedObject, VeltaNoLayoutBlock)
        If AddedLayout IsNot Nothing AndAlso _ChildrenLayouts IsNot Nothing AndAlso (Not _ChildrenLayouts.ContainsKey(AddedLayout.ID)) Then _ChildrenLayouts.Add(AddedLayout, "")
        ' This runs for every added object, whatever its type, so each layout instance's cached
        ' values are discarded after any child is added. The loop reads the ChildrenLayouts
        ' property rather than the field.
        For Each Layout As VeltaNoLayoutBlock In ChildrenLayouts.List
            If Layout.LayoutInstance IsNot Nothing Then Layout.LayoutInstance.ResetCashedValues(True, Nothing)
        Next
        _CashedSubElementsToLayout = Nothing

        If _CashedChildrenLocations IsNot Nothing Then
            Dim Loc As VeltaNoLocation = TryCast(AddedObject, VeltaNoLocation)
            If Loc IsNot Nothing AndAlso (Not _CashedChildrenLocations.ContainsKey(Loc.ID)) Then _CashedChildrenLocations.Add(Loc, "")
        End If

        If _CashedChildrenWires IsNot Nothing Then
            Dim Wire As VeltaNoWire = TryCast(AddedObject, VeltaNoWire)
            If Wire IsNot Nothing AndAlso (Not _CashedChildrenWires.ContainsKey(Wire.ID)) Then _CashedChildrenWires.Add(Wire, "")
        End If
        If _CashedChildrenCables IsNot Nothing Then
            Dim Cable As VeltaNoCable = TryCast(AddedObject, VeltaNoCable)
            If Cable IsNot Nothing AndAlso (Not _CashedChildrenCables.ContainsKey(Cable.ID)) Then _CashedChildrenCables.Add(Cable, "")
        End If

        If _CashedChildrenConnectors IsNot Nothing Then
            Dim Connector As VeltaNoConnector = TryCast(AddedObject, VeltaNoConnector)
            If Connector IsNot Nothing AndAlso (Not _CashedChildrenConnectors.ContainsKey(Connector.ID)) Then _CashedChildrenConnectors.Add(Connector, "")
        End If

        ' AddToCashedWorkObjectListByCatalogueID only clears BomCashes, so a new child work object
        ' empties the root's whole BOM cache. When RootWorkObject is Nothing, nothing is cleared.
        Dim NewWorkObject As VeltaNoWorkObject = TryCast(AddedObject, VeltaNoWorkObject)
        If NewWorkObject IsNot Nothing AndAlso RootWorkObject IsNot Nothing Then RootWorkObject.AddToCashedWorkObjectListByCatalogueID(NewWorkObject)

        ' Splice junctions are recognised only by a Type equal to the literal "Splice junction"; a
        ' port group of any other type stays out of this cache.
        If _CashedChildrenSpliceJunctions IsNot Nothing Then
            Dim SpliceJunction As VeltaNoConnectionPortGroup = TryCast(AddedObject, VeltaNoConnectionPortGroup)
            If SpliceJunction IsNot Nothing AndAlso SpliceJunction.Type = "Splice junction" AndAlso Not _CashedChildrenSpliceJunctions.ContainsKey(SpliceJunction.ID) Then _CashedChildrenSpliceJunctions.Add(SpliceJunction, "")
        End If
    End Sub

    ''' <summary>
    ''' Discards every entry of BomCashes instead of adding the given object. Adds and removes
    ''' therefore both leave the BOM cache empty.
    ''' </summary>
    Public Sub AddToCashedWorkObjectListByCatalogueID(NewWorkObject As VeltaNoWorkObject)
        BomCashes.Clear()
    End Sub

    ''' <summary>
    ''' Mirrors AddObjectToChildrenCashes: the base runs first, then each cache that is not Nothing
    ''' drops the object if its key is present. Unlike adding, a property with no definition or an
    ''' unknown name never triggers a reset here.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)

        ' Presence is tested by the definition's clean name, but removal is by the property object
        ' itself.
        If _CashedExistingProperties IsNot Nothing Then
            Dim prop As VeltaNoProperty = TryCast(RemovedObject, VeltaNoProperty)
            If prop IsNot Nothing AndAlso prop.Definition IsNot Nothing AndAlso _CashedExistingProperties.ContainsKey(prop.Definition.CleanName) Then
                _CashedExistingProperties.Remove(prop)
            End If
        End If

        ' The Is test compares instances, so removing a list item other than the cached one leaves
        ' the cache intact.
        Dim ListItem As VeltaNoListItem = TryCast(RemovedObject, VeltaNoListItem)
        ' The flag is cleared while the block becomes Nothing, so the next request does a fresh
        ' scan.
        If ListItem IsNot Nothing AndAlso ListItem Is _CashedListItemBlock Then
            _CashedListItemBlock = Nothing
            _ListItemBlockCashed = False
        End If


        If _CashedConnectionPorts IsNot Nothing Then
            Dim Port As VeltaNoConnectionPort = TryCast(RemovedObject, VeltaNoConnectionPort)
            If Port IsNot Nothing AndAlso _CashedConnectionPorts.ContainsKey(Port.ID) Then _CashedConnectionPorts.Remove(Port)
        End If

        If _CashedConnectionPortGroups IsNot Nothing Then
            Dim PortGroup As VeltaNoConnectionPortGroup = TryCast(RemovedObject, VeltaNoConnectionPortGroup)
            If PortGroup IsNot Nothing AndAlso _CashedConnectionPortGroups.ContainsKey(PortGroup.ID) Then _CashedConnectionPortGroups.Remove(PortGroup)
        End If

        If _CashedChildrenGraphicalObjects IsNot Nothing Then
            Dim GraphObj As VeltaNoGraphicalObject = TryCast(RemovedObject, VeltaNoGraphicalObject)
            If GraphObj IsNot Nothing AndAlso _CashedChildrenGraphicalObjects.ContainsKey(GraphObj.ID) Then _CashedChildrenGraphicalObjects.Remove(GraphObj)
        End If

        If _CashedChildrenIOs IsNot Nothing Then
            Dim WireIO As VeltaNoPLCIO = TryCast(RemovedObject, VeltaNoPLCIO)
            If WireIO IsNot Nothing AndAlso _CashedChildrenIOs.ContainsKey(WireIO.ID) Then _CashedChildrenIOs.Remove(WireIO)
        End If
        ' As on add, every removal, whatever its type, resets all child layout instances;
        ' _CashedSubElementsToLayout is dropped further down.
        For Each Layout As VeltaNoLayoutBlock In ChildrenLayouts.List
            If Layout.LayoutInstance IsNot Nothing Then Layout.LayoutInstance.ResetCashedValues(True, Nothing)
        Next

        If _CashedChildrenLocations IsNot Nothing Then
            Dim Loc As VeltaNoLocation = TryCast(RemovedObject, VeltaNoLocation)
            If Loc IsNot Nothing AndAlso _CashedChildrenLocations.ContainsKey(Loc.ID) Then _CashedChildrenLocations.Remove(Loc)
        End If

        If _CashedChildrenWires IsNot Nothing Then
            Dim Wire As VeltaNoWire = TryCast(RemovedObject, VeltaNoWire)
            If Wire IsNot Nothing AndAlso _CashedChildrenWires.ContainsKey(Wire.ID) Then _CashedChildrenWires.Remove(Wire)
        End If

        If _CashedChildrenCables IsNot Nothing Then
            Dim Cable As VeltaNoCable = TryCast(RemovedObject, VeltaNoCable)
            If Cable IsNot Nothing AndAlso _CashedChildrenCables.ContainsKey(Cable.ID) Then _CashedChildrenCables.Remove(Cable)
        End If

        If _CashedChildrenConnectors IsNot Nothing Then
            Dim Connector As VeltaNoConnector = TryCast(RemovedObject, VeltaNoConnector)
            If Connector IsNot Nothing AndAlso _CashedChildrenConnectors.ContainsKey(Connector.ID) Then _CashedChildrenConnectors.Remove(Connector)
        End If
        _CashedSubElementsToLayout = Nothing

        Dim NewWorkObject As VeltaNoWorkObject = TryCast(RemovedObject, VeltaNoWorkObject)
        ' Clears the root's BomCashes, the same effect as adding a child work object.
        If NewWorkObject IsNot Nothing AndAlso RootWorkObject IsNot Nothing Then RootWorkObject.RemoveFromCashedWorkObjectListByCatalogueID(NewWorkObject)

        If _CashedChildrenSpliceJunctions IsNot Nothing Then
            Dim SpliceJunction As VeltaNoConnectionPortGroup = TryCast(RemovedObject, VeltaNoConnectionPortGroup)
            If SpliceJunction IsNot Nothing AndAlso SpliceJunction.Type = "Splice junction" AndAlso _CashedChildrenSpliceJunctions.ContainsKey(SpliceJunction.ID) Then _CashedChildrenSpliceJunctions.Remove(SpliceJunction)
        End If
    End Sub

    ''' <summary>
    ''' Same single effect as AddToCashedWorkObjectListByCatalogueID.
    ''' </summary>
    Public Sub RemoveFromCashedWorkObjectListByCatalogueID(NewWorkObject As VeltaNoWorkObject)
        BomCashes.Clear()
    End Sub

    ''' <summary>
    ''' The base returns the object that replaces ObjectToUpdate. If it hands back the same
    ''' instance, nothing was replaced and the caches stay as they are. Otherwise the old object is
    ''' swapped for the new one in only the property, list item, port, port group and graphical
    ''' object caches; the other caches are left unchanged.
    ''' </summary>
    Public Overrides Function UpdateObjectInChildrenCashes(ObjectToUpdate As VeltaNoObject) As VeltaNoObject
        Dim NewUpdatedObject As VeltaNoObject = MyBase.UpdateObjectInChildrenCashes(ObjectToUpdate)

        If NewUpdatedObject Is ObjectToUpdate Then Return NewUpdatedObject

        If _CashedExistingProperties IsNot Nothing Then
            Dim CashedProp As VeltaNoProperty = TryCast(ObjectToUpdate, VeltaNoProperty)
            If CashedProp IsNot Nothing AndAlso _CashedExistingProperties.ContainsKey(CashedProp.Definition.CleanName) Then
                Dim Pos As Integer = _CashedExistingProperties.List.IndexOf(CashedProp)
                ' Replacement goes through the clean-name key, so the new object takes the old
                ' property's slot under the same key.
                _CashedExistingProperties.Replace(NewUpdatedObject, CashedProp.Definition.CleanName)
            End If
        End If

        Dim ListItem As VeltaNoListItem = TryCast(ObjectToUpdate, VeltaNoListItem)
        ' This is set whenever the replaced object is a list item, without comparing it to the
        ' currently cached block and without changing _ListItemBlockCashed.
        If ListItem IsNot Nothing Then _CashedListItemBlock = NewUpdatedObject

        If _CashedConnectionPorts IsNot Nothing Then
            Dim ConnectionPort As VeltaNoConnectionPort = TryCast(ObjectToUpdate, VeltaNoConnectionPort)
            If ConnectionPort IsNot Nothing AndAlso _CashedConnectionPorts.ContainsKey(ConnectionPort.ID) Then
                ' Position is kept by removing the old object and inserting the new one at the old
                ' index. Example: the old port sits at index 2 of five; after Remove four remain,
                ' and Insert at 2 puts the new port where the old one was, so the ports around it
                ' keep their order.
                Dim Pos As Integer = _CashedConnectionPorts.List.IndexOf(ConnectionPort)
                _CashedConnectionPorts.Remove(ObjectToUpdate)
                _CashedConnectionPorts.Insert(Pos, NewUpdatedObject, "")
            End If
        End If
        If _CashedConnectionPortGroups IsNot Nothing Then
            Dim ConnectionPort As VeltaNoConnectionPortGroup = TryCast(ObjectToUpdate, VeltaNoConnectionPortGroup)
            If ConnectionPort IsNot Nothing AndAlso _CashedConnectionPortGroups.ContainsKey(ConnectionPort.ID) Then
                Dim Pos As Integer = _CashedConnectionPortGroups.List.IndexOf(ConnectionPort)
                _CashedConnectionPortGroups.Remove(ObjectToUpdate)
                _CashedConnectionPortGroups.Insert(Pos, NewUpdatedObject, "")
            End If
        End If
        If _CashedChildrenGraphicalObjects IsNot Nothing Then
            Dim GraphicalObject As VeltaNoGraphicalObject = TryCast(ObjectToUpdate, VeltaNoGraphicalObject)
            If GraphicalObject IsNot Nothing AndAlso _CashedChildrenGraphicalObjects.ContainsKey(GraphicalObject.ID) Then
                Dim Pos As Integer = _CashedChildrenGraphicalObjects.List.IndexOf(GraphicalObject)
                _CashedChildrenGraphicalObjects.Remove(ObjectToUpdate)
                _CashedChildrenGraphicalObjects.Insert(Pos, NewUpdatedObject, "")
            End If
        End If

        Return NewUpdatedObject
    End Function

    ''' <summary>
    ''' Called when a property definition changes. Each cached definition reference that is the same
    ''' instance as ReferencePropertyDefinition is cleared, together with the flag saying its value
    ''' is cached. The quantity, the assembly flag and the sub-elements-to-layout cache are reset
    ''' for every definition passed in, matching or not.
    ''' </summary>
    Public Overridable Sub UpdateCashedProperty(ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        If _CashedWorkIdPropertyDefinition Is ReferencePropertyDefinition Then
            _WorkIdPropertyCashed = False
            _CashedWorkIdPropertyDefinition = Nothing
        End If
        If _CashedCatalogueIDPropertyDefinition Is ReferencePropertyDefinition Then
            _CatalogueIDPropertyCashed = False
            _CashedCatalogueIDPropertyDefinition = Nothing
        End If
        If _CashedImagePropertyDefinition Is ReferencePropertyDefinition Then
            _ImagedCashed = False
            _CashedImagePropertyDefinition = Nothing
        End If
        _CashedQuantity = -1
        _CashedQuantityPropertyDefinition = Nothing
        If _CashedModifyBuiltSystemPropertyDefinition Is ReferencePropertyDefinition Then _CashedModifyBuiltSystemPropertyDefinition = Nothing
        ' Only the flag is cleared here; _CashedVirtualPartPropertyDefinition keeps its reference.
        If _CashedVirtualPartPropertyDefinition Is ReferencePropertyDefinition Then _VirtualPartCashed = False
        _IsAssemblyCashed = False
        _CashedSubElementsToLayout = Nothing
        If _CashedDisplayedPropertyDefinition Is ReferencePropertyDefinition Then
            _CashedDisplayedPropertyDefinition = Nothing
            ' A change to the displayed property definition also resets the cached values of the
            ' parent class catalogue, when there is one.
            If ParentClassCatalogue IsNot Nothing Then ParentClassCatalogue.ResetCashedValues(False, Nothing)
        End If
        If _ShowWorkIDValueOnChildrenSubPartsPropertyDefinition Is ReferencePropertyDefinition Then _ShowWorkIDValueOnChildrenSubPartsPropertyDefinition = Nothing
        If _CashedIncludeInHarnessPropertyDefinition Is ReferencePropertyDefinition Then _CashedIncludeInHarnessPropertyDefinition = Nothing
    End Sub

    ''' <summary>
    ''' Disposes the previous image first, releasing the file and graphics resources it held.
    ''' _CashedImage is left as Nothing when the image property's value is blank.
    ''' _CashedImagePropertyDefinition must be set before this is called.
    ''' </summary>
    Private Sub CashImage()
        If _CashedImage IsNot Nothing Then _CashedImage.Dispose()
        _CashedImage = Nothing

        If _CashedImagePropertyDefinition.GetValue(Me, True) = "" Then Exit Sub

        Try
            ' The path joins ImagesPath and the property value with no separator added, so one of
            ' them must supply it. Any failure, such as a missing or unreadable file, is swallowed
            ' and leaves _CashedImage as Nothing. Image.FromFile keeps the file locked until the
            ' image is disposed.
            _CashedImage = System.Drawing.Image.FromFile(Environment(True).ImagesPath & _CashedImagePropertyDefinition.GetValue(Me, True))
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region " Mapping with workblock "
    ''' <summary>
    ''' Each connection point of the linked block maps itself onto this object. The first point that
    ''' fails ends the loop and returns False, so later points stay unmapped; with no points at all
    ''' the result is True. OverrideItemStructure is passed ByRef through every call, so a value set
    ''' while mapping one point is seen by the next and returned to the caller.
    ''' </summary>
    Protected Overridable Function MapConnectionPorts(LinkedWorkBlock As VeltaNoWorkBlock, ParentContextualLink As VeltaNoRelationalLink, Optional ByRef OverrideItemStructure As VeltaNoWorkBlock.OverrideItemStructureStatuses = VeltaNoWorkBlock.OverrideItemStructureStatuses.Undefined) As Boolean
        Dim Result As Boolean = True

        For Each ConnectionPoint As VeltaNoConnectionPoint In LinkedWorkBlock.AllSubConnectionPoints.List
            Result = ConnectionPoint.MapWithConnectionPort(Me, ParentContextualLink, False, False, OverrideItemStructure)
            If Result = False Then Return Result
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Same contract as MapConnectionPorts, applied to the linked block's connection point groups.
    ''' </summary>
    Protected Overridable Function MapConnectionPortGroups(LinkedWorkBlock As VeltaNoWorkBlock, ParentContextualLink As VeltaNoRelationalLink, Optional ByRef OverrideItemStructure As VeltaNoWorkBlock.OverrideItemStructureStatuses = VeltaNoWorkBlock.OverrideItemStructureStatuses.Undefined) As Boolean
        Dim Result As Boolean = True

        For Each ConnectionPointGroup As VeltaNoConnectionPointGroup In LinkedWorkBlock.AllSubConnectionPointGroups.List
            Result = ConnectionPointGroup.MapWithConnectionPortGroup(Me, ParentContextualLink, False, OverrideItemStructure)
            If Result = False Then Return Result
        Next

        Return Result
    End Function

    Public Function LinkWithCompatibleConnectionPort(ConnectionPointToLinkWith As VeltaNoConnectionPoint) As VeltaNoConnectionPort
        ' A point that already represents a port gets that port back, with no search and no new
        ' link.
        If ConnectionPointToLinkWith.RepresentedConnectionPort IsNot Nothing Then Return ConnectionPointToLinkWith.RepresentedConnectionPort

        Dim PossibleConnectionPort As New List(Of VeltaNoConnectionPort)
        ' Candidates depend on grouping. A point outside any group may only take this object's
        ' ports that belong to no port group. A grouped point may only take ports of the port
        ' group its own group already represents. A grouped point whose group represents no port
        ' group gets no candidates, so Nothing is returned and no link is made.
        If ConnectionPointToLinkWith.AssociatedConnectionPointGroup Is Nothing Then
            For Each Port As VeltaNoConnectionPort In GetConnectionPortsUnassignedToConnectionPortGroup()
                If Port.LinkedConnectionPoint Is Nothing And Port.IsCompatibleWith(ConnectionPointToLinkWith) Then PossibleConnectionPort.Add(Port)
            Next
        Else
            If ConnectionPointToLinkWith.AssociatedConnectionPointGroup.RepresentedConnectionPortGroup IsNot Nothing Then
                For Each Port As VeltaNoConnectionPort In ConnectionPointToLinkWith.AssociatedConnectionPointGroup.RepresentedConnectionPortGroup.GroupedConnectionPorts.List
                    If Port.LinkedConnectionPoint Is Nothing And Port.IsCompatibleWith(ConnectionPointToLinkWith) Then PossibleConnectionPort.Add(Port)
                Next
            End If
        End If

        Dim ConnectionPortToLinkWith As VeltaNoConnectionPort = Nothing
        ' Example of the choice order: candidates P1 with work ID "A1" and P2 with work ID "B2",
        ' and a point whose LinkedPortObjectID matches neither. Its default label " b2 ", trimmed
        ' and upper-cased, equals "B2", so P2 is chosen. Had no label matched, P1, the first
        ' candidate, would be taken.
        If PossibleConnectionPort.Count > 0 Then
            For Each Port As VeltaNoConnectionPort In PossibleConnectionPort
                If Port.ObjectID.Trim = ConnectionPointToLinkWith.LinkedPortObjectID.Trim Then
                    ConnectionPortToLinkWith = Port
                    Exit For
                End If
            Next
            ' This loop runs after the ObjectID loop and only picks a port when that loop found
            ' none. An ObjectID match therefore takes precedence over a work ID match.
            For Each Pt As VeltaNoConnectionPort In PossibleConnectionPort
                If ConnectionPortToLinkWith Is Nothing AndAlso Pt.WorkIDProperty IsNot Nothing AndAlso Pt.WorkIDProperty.GetValue(Pt, True).Trim.ToUpper = ConnectionPointToLinkWith.DefaultLabel.Trim.ToUpper Then
                    ConnectionPortToLinkWith = Pt
                    Exit For
                End If
            Next
            If ConnectionPortToLinkWith Is Nothing Then ConnectionPortToLinkWith = PossibleConnectionPort(0)

            ' The chosen port is linked through the "Represents" relation; linking happens only
            ' when at least one candidate exists.
            ConnectionPointToLinkWith.LinkWith(ConnectionPortToLinkWith, "Represents", Nothing, True)
        End If

        Return ConnectionPortToLinkWith
    End Function

    ''' <summary>
    ''' Keeps the order of ConnectionPorts, which decides the first-candidate fallback in
    ''' LinkWithCompatibleConnectionPort.
    ''' </summary>
    Private Function GetConnectionPortsUnassignedToConnectionPortGroup() As List(Of VeltaNoConnectionPort)
        Dim Result As New List(Of VeltaNoConnectionPort)

        For Each Port As VeltaNoConnectionPort In ConnectionPorts.List
            If Port.AssociatedConnectionPortGroup Is Nothing Then Result.Add(Port)
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Candidates are this object's port groups that are linked to no point group yet and are
    ''' compatible. The choice among them is made by
    ''' FilterCompatibleConnectionPortGroupsBasedOnConnectionPointDefaultLabel and then linked with
    ''' "Represents". With no candidate, Nothing is returned and nothing is linked.
    ''' </summary>
    Public Overridable Function LinkWithCompatibleConnectionPortGroup(ConnectionPointGroupToLinkWith As VeltaNoConnectionPointGroup) As VeltaNoConnectionPortGroup
        If ConnectionPointGroupToLinkWith.RepresentedConnectionPortGroup IsNot Nothing Then Return ConnectionPointGroupToLinkWith.RepresentedConnectionPortGroup

        Dim PossibleConnectionPortGroup As New VeltaNoDictionary
        For Each PortGroup As VeltaNoConnectionPortGroup In ConnectionPortGroups.List
            If PortGroup.LinkedConnectionPointGroups.Count = 0 AndAlso PortGroup.IsCompatibleWith(ConnectionPointGroupToLinkWith) Then PossibleConnectionPortGroup.Add(PortGroup, "")
        Next

        Dim ConnectionPortGroupToLinkWith As VeltaNoConnectionPortGroup = Nothing

        If PossibleConnectionPortGroup.Count > 0 Then
            ConnectionPortGroupToLinkWith = FilterCompatibleConnectionPortGroupsBasedOnConnectionPointDefaultLabel(PossibleConnectionPortGroup, ConnectionPointGroupToLinkWith)

            ConnectionPointGroupToLinkWith.LinkWith(ConnectionPortGroupToLinkWith, "Represents", Nothing, True)
        End If

        Return ConnectionPortGroupToLinkWith
    End Function

    ''' <summary>
    ''' Returns the first candidate group whose ports account for every point of the point group, or
    ''' else the first candidate. At least one candidate must be passed in, since List(0) is read on
    ''' fallback. Example: a point group has points labelled A, B and C with blank
    ''' LinkedPortObjectIDs. Group G1 has ports with work IDs A and B, so two points map and 2 ≠ 3.
    ''' G2 has A, B and C, so three map and G2 is returned.
    ''' </summary>
    Protected Function FilterCompatibleConnectionPortGroupsBasedOnConnectionPointDefaultLabel(PossibleConnectionPortGroups As VeltaNoDictionary, ConnectionPointGroupToLinkWith As VeltaNoConnectionPointGroup) As VeltaNoConnectionPortGroup
        For Each PortGroup As VeltaNoConnectionPortGroup In PossibleConnectionPortGroups.List
            Dim ConnectionPointMapInPortGroup As New Dictionary(Of VeltaNoConnectionPoint, VeltaNoConnectionPort)
            For Each Port As VeltaNoConnectionPort In PortGroup.GroupedConnectionPorts.List
                ' Ports without a WorkIDProperty are skipped entirely, even for object ID
                ' matching, so a group can only reach a full match through its other ports.
                If Port.WorkIDProperty IsNot Nothing Then
                    For Each ConnectionPoint As VeltaNoConnectionPoint In ConnectionPointGroupToLinkWith.GroupedConnectionPoints.List
                        ' Select Case True takes the first case whose test is true, so an object
                        ' ID match wins over a label match. The label test applies only to points
                        ' with a blank LinkedPortObjectID and a non-blank label. Exit For leaves
                        ' the point loop after one mapping, so each port maps at most one point,
                        ' and ContainsKey keeps each point mapped at most once.
                        Select Case True
                            Case ConnectionPoint.LinkedPortObjectID = Port.ObjectID
                                If Not ConnectionPointMapInPortGroup.ContainsKey(ConnectionPoint) Then
                                    ConnectionPointMapInPortGroup.Add(ConnectionPoint, Port)
                                    Exit For
                                End If
                            Case ConnectionPoint.LinkedPortObjectID.Trim = "" AndAlso ConnectionPoint.DefaultLabel.Trim <> "" AndAlso ConnectionPoint.DefaultLabel.Trim.ToUpper = Port.WorkIDProperty.GetValue(Port, True).Trim.ToUpper
                                If Not ConnectionPointMapInPortGroup.ContainsKey(ConnectionPoint) Then
                                    ConnectionPointMapInPortGroup.Add(ConnectionPoint, Port)
                                    Exit For
                                End If
                        End Select
                    Next
                End If
            Next

            If ConnectionPointMapInPortGroup.Count = ConnectionPointGroupToLinkWith.GroupedConnectionPoints.Count Then Return PortGroup
        Next

        Return PossibleConnectionPortGroups.List(0)
    End Function
#End Region

#Region " Cross linking all objects "
    ''' <summary>
    ''' Collects every sub object and calls UpdateConnections only on top-level graphical objects;
    ''' nested graphical objects are not called directly here.
    ''' </summary>
    Public Sub JustGotLoaded()
        Dim ObjectsToInitialize As VeltaNoDictionary = GetSubVeltaNoObjectsCollection(Nothing, False, False)

        For Each Obj As VeltaNoObject In ObjectsToInitialize.List
            Dim GraphicalObject As VeltaNoGraphicalObject = TryCast(Obj, VeltaNoGraphicalObject)
            If GraphicalObject IsNot Nothing AndAlso GraphicalObject.IsTopLevelGraphicalObject Then GraphicalObject.UpdateConnections()
        Next
    End Sub
#End Region

#Region " Cash reinitialisation "
    ''' <summary>
    ''' If the base reports False, this class's link caches are left untouched and False is passed
    ''' on. AlreadyResetObjects is passed ByRef, so the base call works on the caller's own set.
    ''' </summary>
    Public Overrides Function ResetCachedLinksAndObjects(Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetCachedLinksAndObjects(AlreadyResetObjects) = False Then Return False

        _LinkedWorkBlocksCashed = False

        _CashedCrossReferenceWorkBlocks = Nothing
        _CashedLocatedIn = Nothing
        _CashedAssociatedFunctions = Nothing
        _CashedLinkedLoneConnectionPointBlocks = Nothing

        Return True
    End Function
#End Region

#Region " Work object predefined cash getting "
    ''' <summary>
    ''' Starts from every sub object and keeps only connection ports that have a linked connection
    ''' point. The loop runs from the last index down, so Remove does not shift items not yet
    ''' visited. Example: [linked port, wire, unlinked port] removes index 2, then index 1, and
    ''' keeps one item.
    ''' </summary>
    Public Overridable Function RequiredPortsToMap() As VeltaNoDictionary
        Dim Result As VeltaNoDictionary = GetSubVeltaNoObjectsCollection(Nothing, False, False)

        For i As Integer = (Result.Count - 1) To 0 Step -1
            Dim Obj As VeltaNoBaseObject = Result.List(i)
            Dim ObjPort As VeltaNoConnectionPort = TryCast(Obj, VeltaNoConnectionPort)
            ' The Nothing case comes first, so LinkedConnectionPoint is never read on an object
            ' that is not a port.
            Select Case True
                Case ObjPort Is Nothing
                    Result.Remove(Obj)
                Case ObjPort.LinkedConnectionPoint Is Nothing
                    Result.Remove(Obj)
            End Select
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Works depth first: this object's ports are added before those of each child work object. The
    ''' same dictionary is passed down and returned, so every level adds to it.
    ''' </summary>
    Public Function AllSubPorts(Optional CurrentPorts As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If CurrentPorts Is Nothing Then CurrentPorts = New VeltaNoDictionary

        For Each Port As VeltaNoConnectionPort In ConnectionPorts.List
            CurrentPorts.Add(Port, "")
        Next

        For Each WorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            CurrentPorts = WorkObject.AllSubPorts(CurrentPorts)
        Next

        Return CurrentPorts
    End Function

    ''' <summary>
    ''' IncludeItself decides only whether the starting object is added. Recursive calls pass True,
    ''' so every descendant is included. ForBomsAndPartsList is passed down unchanged.
    ''' </summary>
    Public Overridable Function AllWorkObjects(Optional CurrentWorkObjects As VeltaNoDictionary = Nothing, Optional IncludeItself As Boolean = False, Optional ForBomsAndPartsList As Boolean = False) As VeltaNoDictionary
        If CurrentWorkObjects Is Nothing Then CurrentWorkObjects = New VeltaNoDictionary
        If IncludeItself Then CurrentWorkObjects.Add(Me, "")

        For Each WorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            CurrentWorkObjects = WorkObject.AllWorkObjects(CurrentWorkObjects, True, ForBomsAndPartsList)
        Next

        Return CurrentWorkObjects
    End Function
    ''' <summary>
    ''' A child that is a graphical object is listed and not descended into; only non-graphical
    ''' children are searched further. Example: a non-graphical child A holds graphical G, which
    ''' holds graphical H; G is listed and H is not.
    ''' </summary>
    Public Function GetTopLevelGraphicalObjects(Optional AlreadyListedObjects As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If AlreadyListedObjects Is Nothing Then AlreadyListedObjects = New VeltaNoDictionary

        For Each WorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            Dim GraphicalObject As VeltaNoGraphicalObject = TryCast(WorkObject, VeltaNoGraphicalObject)
            If GraphicalObject IsNot Nothing Then
                AlreadyListedObjects.Add(GraphicalObject, "")
            Else
                AlreadyListedObjects = WorkObject.GetTopLevelGraphicalObjects(AlreadyListedObjects)
            End If
        Next

        Return AlreadyListedObjects
    End Function

    ''' <summary>
    ''' Sheets found recursively under System-class children are added before this level's direct
    ''' sheet children. Only children whose class is a subclass of "System" are descended into, so
    ''' sheets below other kinds of children are not collected.
    ''' </summary>
    Public Function GetChildrenSheets(Optional AlreadyListedSheets As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If AlreadyListedSheets Is Nothing Then AlreadyListedSheets = New VeltaNoDictionary

        For Each WorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            If WorkObject.Class.IsSubClassOf("System", True) Then AlreadyListedSheets = WorkObject.GetChildrenSheets(AlreadyListedSheets)
        Next

        For Each WorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            Dim Sheet As VeltaNoSheet = TryCast(WorkObject, VeltaNoSheet)
            If Sheet IsNot Nothing Then AlreadyListedSheets.Add(Sheet, "")
        Next

        Return AlreadyListedSheets
    End Function
#End Region

End Class
