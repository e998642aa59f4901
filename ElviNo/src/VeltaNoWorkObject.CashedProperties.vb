' Builds lookups over a work object's tree and keeps most of them after the first read: a
' catalogue ID to work objects map, the functions that implement this object, the lone connection
' point blocks reached through sub ports, and the wires found at each port. The catalogue map is
' not kept on the object itself but in the root work object's BomCashes, keyed by this object, so
' all objects under one root share one store. Cached results are returned unchanged while their
' field is set, so later model changes are not seen through them. The graphical representation
' check is recomputed on every read and draws on each object's cached lone block list.
Imports System.Math
Imports WW.Math
Imports WW.Math.Interpolation
Imports Microsoft.VisualBasic

Partial Public Class VeltaNoWorkObject
    Inherits VeltaNoObject

    ''' <summary>
    ''' Looks for this object's map in the root's BomCashes first. When none is found it creates a
    ''' new map, registers it with the root before filling it, and fills it in place, so the stored
    ''' entry ends up complete. IDs are trimmed and upper-cased, so " ab1 " and "AB1" share one key.
    ''' Objects with no catalogue ID property, objects not listed in BOMs, and objects with a blank
    ''' ID are left out. With no root object nothing is stored, so the map is rebuilt on every read.
    ''' </summary>
    Public Overridable ReadOnly Property WorkObjectListByCatalogueID As Dictionary(Of String, VeltaNoDictionary)
        Get
            Dim catalogueMap As Dictionary(Of String, VeltaNoDictionary) = Nothing
            If RootWorkObject IsNot Nothing AndAlso RootWorkObject.BomCashes.ContainsKey(Me) Then catalogueMap = RootWorkObject.BomCashes(Me)
            If catalogueMap Is Nothing Then
                catalogueMap = New Dictionary(Of String, VeltaNoDictionary)()
                If RootWorkObject IsNot Nothing AndAlso Not RootWorkObject.BomCashes.ContainsKey(Me) Then RootWorkObject.BomCashes.Add(Me, catalogueMap)
                For Each workObject As VeltaNoWorkObject In AllWorkObjects(Nothing, False, True).List
                    Dim catalogueID As String = ""
                    If workObject.CatalogueIDProperty IsNot Nothing AndAlso workObject.ShouldPartsBeListedInBOMs(False) Then
                        catalogueID = workObject.CatalogueIDProperty.GetValue(workObject, True).Trim().ToUpper()
                        If catalogueID.Trim() <> "" Then
                            If Not catalogueMap.ContainsKey(catalogueID) Then catalogueMap.Add(catalogueID, New VeltaNoDictionary())
                            catalogueMap(catalogueID).Add(workObject, "")
                        End If
                    End If
                Next
            End If
            Return catalogueMap
        End Get
    End Property

    Public ReadOnly Property BomCashes As Dictionary(Of VeltaNoWorkObject, Dictionary(Of String, VeltaNoDictionary))
        Get
            ' Created on first read. Each work object key holds its own catalogue map, so objects
            ' under the same root do not overwrite each other's entries.
            If _BomCashes Is Nothing Then _BomCashes = New Dictionary(Of VeltaNoWorkObject, Dictionary(Of String, VeltaNoDictionary))()
            Return _BomCashes
        End Get
    End Property

    ''' <summary>
    ''' Filled on first read from the "ImplementedBy" links pointing to this object. Only
    ''' VeltaNoFunction objects are kept, and links added later are not picked up while the cache is
    ''' set.
    ''' </summary>
    Public ReadOnly Property AssociatedFunctions As VeltaNoDictionary
        Get
            If _CashedAssociatedFunctions Is Nothing Then
                _CashedAssociatedFunctions = New VeltaNoDictionary()
                For Each linkedObject As VeltaNoObject In LinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "ImplementedBy").List
                    Dim implementedFunction As VeltaNoFunction = TryCast(linkedObject, VeltaNoFunction)
                    If implementedFunction IsNot Nothing Then _CashedAssociatedFunctions.Add(implementedFunction, "")
                Next
            End If
            Return _CashedAssociatedFunctions
        End Get
    End Property

    Public ReadOnly Property LinkedLoneConnectionPointBlocks As VeltaNoDictionary
        Get
            ' Each sub port adds the parent block of its linked connection point only when both
            ' the point and the block pass IsValid(False, False) and the block is a lone
            ' connection point block. Once built, the list is not rebuilt while the field is set.
            If _CashedLinkedLoneConnectionPointBlocks Is Nothing Then
                _CashedLinkedLoneConnectionPointBlocks = New VeltaNoDictionary()
                For Each port As VeltaNoConnectionPort In AllSubPorts(Nothing).List
                    If port.LinkedConnectionPoint IsNot Nothing AndAlso port.LinkedConnectionPoint.IsValid(False, False) Then
                        If port.LinkedConnectionPoint.ParentConnectionPointBlock IsNot Nothing AndAlso port.LinkedConnectionPoint.ParentConnectionPointBlock.IsValid(False, False) Then
                            If port.LinkedConnectionPoint.ParentConnectionPointBlock.IsLoneConnectionPointBlock Then _CashedLinkedLoneConnectionPointBlocks.Add(port.LinkedConnectionPoint.ParentConnectionPointBlock, "")
                        End If
                    End If
                Next
            End If
            Return _CashedLinkedLoneConnectionPointBlocks
        End Get
    End Property

    Public ReadOnly Property IsRepresentedGraphically As Boolean
        Get
            ' Starts from TopMostComponent, or from this object when there is none, so every
            ' object under the same top component gets the same answer. Any single
            ' non-representation work block, layout child with an instance, or linked lone
            ' connection point block is enough to return True.
            Dim representationCount As Integer = 0
            Dim topComponent As VeltaNoWorkObject = TopMostComponent
            If topComponent Is Nothing Then topComponent = Me
            For Each workObject As VeltaNoWorkObject In topComponent.AllWorkObjects(Nothing, True, False).List
                For Each workBlock As VeltaNoWorkBlock In workObject.LinkedWorkBlocks.List
                    If Not workBlock.RepresentationBlock Then representationCount += 1
                Next
                Dim connector As VeltaNoConnector = TryCast(workObject, VeltaNoConnector)
                If connector IsNot Nothing Then
                    ' Pins of a connector count as well as the connector's own work blocks, so a
                    ' connector drawn only through its pins is still treated as represented.
                    For Each pin As VeltaNoConnectorPin In connector.ChildrenPins.List
                        For Each pinBlock As VeltaNoWorkBlock In pin.LinkedWorkBlocks.List
                            If Not pinBlock.RepresentationBlock Then representationCount += 1
                        Next
                    Next
                End If
                For Each layoutBlock As VeltaNoLayoutBlock In workObject.ChildrenLayouts.List
                    If layoutBlock.LayoutInstance IsNot Nothing Then representationCount += 1
                Next
                ' Reads each object's cached lone block list, so this count reflects that list as
                ' it was when it was first built.
                representationCount += workObject.LinkedLoneConnectionPointBlocks.Count
            Next
            If representationCount = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    'This property is a hack. It is used to pass on an object to be queried for the content of the parts list.
    'A global variable is used to have the user requested set of parts and not the part of the current objet.

    Public Shared Property LastUsedPartsQueriedObject As VeltaNoWorkObject
        Get
            ' The value is shared by every instance, so setting it through any object replaces it
            ' for all of them.
            Return _LastUsedPartsQueriedObject
        End Get
        Set(value As VeltaNoWorkObject)
            _LastUsedPartsQueriedObject = value
        End Set
    End Property

    Public ReadOnly Property IncludeInHarness As Boolean
        Get
            ' The definition field also marks the result as computed. Once it is set, the stored
            ' boolean is returned without reading the value again. When there is no class or no
            ' "Include in harness" definition, False is returned and nothing is stored, so the
            ' lookup is tried again on the next read.
            If _CashedIncludeInHarnessPropertyDefinition Is Nothing Then
                If [Class] Is Nothing Then Return False
                _CashedIncludeInHarnessPropertyDefinition = [Class]("Include in harness", True)
                If _CashedIncludeInHarnessPropertyDefinition Is Nothing Then Return False
                Dim s As String = _CashedIncludeInHarnessPropertyDefinition.GetValue(Me, True)
                ' Only an exact match with cstVeltaNoTRUE gives True. Any other text, including an
                ' empty value, gives False.
                If s = VeltaNoObject.cstVeltaNoTRUE Then
                    _CashedIncludeInHarness = True
                Else
                    _CashedIncludeInHarness = False
                End If
            End If
            Return _CashedIncludeInHarness
        End Get
    End Property

    Public ReadOnly Property WireListByConnectedPorts As Dictionary(Of VeltaNoConnectionPort, VeltaNoDictionary)
        Get
            Dim wire As VeltaNoWire
            Dim singleWire As VeltaNoSingleWire
            Dim connectedPort As VeltaNoConnectionPort
            Dim portIndex As Integer
            Dim portCount As Integer
            ' Built once from every wire under the root, mapping each port to the wires that touch
            ' it. With no root object an empty map is stored and kept.
            If _CashedWireListByConnectedPorts Is Nothing Then
                _CashedWireListByConnectedPorts = New Dictionary(Of VeltaNoConnectionPort, VeltaNoDictionary)()
                If RootWorkObject IsNot Nothing Then
                    For Each wireObject As VeltaNoWorkObject In RootWorkObject.GetAllWires()
                        wire = TryCast(wireObject, VeltaNoWire)
                        singleWire = TryCast(wireObject, VeltaNoSingleWire)
                        ' Cases are tried in order, so an object that casts to VeltaNoWire never
                        ' reaches the VeltaNoSingleWire branch.
                        Select Case True
                            Case wire IsNot Nothing
                                ' A VeltaNoWire counts against both of its ends. Index 0 is the
                                ' source port and index 1 is the destination port. An end with no
                                ' port is skipped.
                                For portIndex = 0 To 1
                                    If portIndex = 0 Then
                                        connectedPort = wire.SourceConnectedPort(True)
                                    Else
                                        connectedPort = wire.DestinationConnectedPort(True)
                                    End If
                                    If connectedPort IsNot Nothing Then
                                        If Not _CashedWireListByConnectedPorts.ContainsKey(connectedPort) Then _CashedWireListByConnectedPorts.Add(connectedPort, New VeltaNoDictionary())
                                        _CashedWireListByConnectedPorts(connectedPort).Add(wire, "")
                                    End If
                                Next
                            Case singleWire IsNot Nothing
                                ' Only the first two entries of ConnectedPorts are used. A Nothing
                                ' entry still takes up one of the two slots, so a list of Nothing,
                                ' A, B records only A.
                                portCount = 0
                                For Each port As VeltaNoConnectionPort In singleWire.ConnectedPorts.List
                                    If port IsNot Nothing Then
                                        If Not _CashedWireListByConnectedPorts.ContainsKey(port) Then _CashedWireListByConnectedPorts.Add(port, New VeltaNoDictionary())
                                        _CashedWireListByConnectedPorts(port).Add(singleWire, "")
                                    End If
                                    portCount += 1
                                    If portCount = 2 Then Exit For
                                Next
                        End Select
                    Next
                End If
            End If
            Return _CashedWireListByConnectedPorts
        End Get
    End Property

End Class
