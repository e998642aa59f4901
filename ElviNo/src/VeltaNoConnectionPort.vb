' Models a connection port: a work object under a parent that is tied to three other objects
' through relational links. It reaches a graphical connection point through "Represents", a port
' group through "GroupedIn", and a connector through "IsIncludedIn". Most properties resolve
' lazily from those links or from class property definitions and keep the result in private
' fields; the link-cache, property-update and reset overrides clear those fields so the next read
' goes back to the source. On top of these lookups the class answers named queries, builds display
' labels and extended IDs, and narrows mapping candidates. It also walks equipotential nets to
' renumber wires and collects harness sub-nets and lugs by recursing through the wires listed in
' the root's WireListByConnectedPorts, passing shared "processed" dictionaries down each recursion
' to stop cycles.
Imports ElviNo.VeltaNoInterfaces
''' <summary>
''' The overrides below extend the base class's cache, link, query, label, mapping and delete
''' behaviour, and each calls the base first except where noted.
''' </summary>
Public Class VeltaNoConnectionPort
    Inherits VeltaNoWorkObject

    ''' <summary>
    ''' Blank construction only forwards the flag, so no properties are mapped from a connection
    ''' point and no ObjectChildAdded event is raised.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Creates the port under Parent and copies matching property values from
    ''' ReferenceConnectionPoint. It raises ObjectChildAdded on Parent unless FromDerivedClass is
    ''' True, in which case this constructor skips that call.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, Optional ByVal ClassName As String = "Connection port", Optional ByVal ReferenceConnectionPoint As VeltaNoConnectionPoint = Nothing, Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, ClassName, , IsSystem, [ReadOnly], True, , , )
        ' When the base construction set CreationError, the port is neither mapped nor announced
        ' to its parent.
        If CreationError Then Exit Sub
        ' Mapping runs before the parent event, so any handler of ObjectChildAdded already sees
        ' the copied values.
        MapProperties(ReferenceConnectionPoint)
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    ''' <summary>
    ''' Copies values by property name from the connection point's PropertiesToMap into this port's
    ''' class properties. A Nothing point, a Nothing list, or a name that this port's class does not
    ''' define each leave the port's own values untouched.
    ''' </summary>
    Private Sub MapProperties(ByVal ReferenceConnectionPoint As VeltaNoConnectionPoint)
        If ReferenceConnectionPoint Is Nothing Then Exit Sub
        If ReferenceConnectionPoint.PropertiesToMap Is Nothing Then Exit Sub
        For Each NavigatedValueHolder As IVeltaNoValueHolder In ReferenceConnectionPoint.PropertiesToMap
            ' The match is by Name only: a holder named "Type" on the point feeds this port's
            ' "Type" definition, whatever class the point has.
            Dim TargetValueHolder As IVeltaNoValueHolder = [Class].Item(NavigatedValueHolder.Name, True)
            If TargetValueHolder IsNot Nothing Then
                ' The value is read from the connection point as the owner and written with this
                ' port as the owner.
                TargetValueHolder.SetValue(Me, NavigatedValueHolder.GetValue(ReferenceConnectionPoint, True), True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' While this definition field is non-Nothing, the getter treats the format as resolved and
    ''' returns _CashedAssociatedNumberingFormat as is, even when that is Nothing; clearing the
    ''' field is what forces a re-read.
    ''' </summary>
    Private _CashedAssociatedNumberingFormatPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedAssociatedNumberingFormat As VeltaNoNumberingFormat
    Public Property AssociatedNumberingFormat As VeltaNoNumberingFormat
        Get
            Try
                ' The session lookup happens only on the first read after a reset, a set, or an
                ' UpdateCashedProperty for this definition.
                If _CashedAssociatedNumberingFormatPropertyDefinition Is Nothing Then
                    ' Without a class there is no property to read; the definition stays Nothing,
                    ' so the next read tries again.
                    If [Class] Is Nothing Then Return Nothing
                    _CashedAssociatedNumberingFormatPropertyDefinition = [Class].Item("Connected wire numbering format", True)
                    ' The property holds a hierarchical path string that the session turns back
                    ' into the format object. If this call throws after the definition was stored,
                    ' the Catch returns Nothing while the stored definition makes later reads
                    ' return the previously held format field until a reset.
                    _CashedAssociatedNumberingFormat = Session.GetObjectByHierarchicalPath(_CashedAssociatedNumberingFormatPropertyDefinition.GetValue(Me, True))
                End If
                Return _CashedAssociatedNumberingFormat
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As VeltaNoNumberingFormat)
            ' value must be a format object, because its HierarchicalPathByString is what gets
            ' stored.
            [Class].Item("Connected wire numbering format", True).SetValue(Me, value.HierarchicalPathByString, True)
            ' Clearing both fields makes the next get resolve the path it just wrote rather than
            ' return the old object.
            _CashedAssociatedNumberingFormat = Nothing
            _CashedAssociatedNumberingFormatPropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' A separate Boolean marks the group as resolved because Nothing is itself a valid resolved
    ''' answer (an ungrouped port).
    ''' </summary>
    Private _AssociatedConnectionPortGroupCashed As Boolean = False
    Private _CashedAssociatedConnectionPortGroup As VeltaNoConnectionPortGroup
    Public Property AssociatedConnectionPortGroup As VeltaNoConnectionPortGroup
        Get
            If Not _AssociatedConnectionPortGroupCashed Then
                _CashedAssociatedConnectionPortGroup = Nothing
                ' Only the first object reached by a FROM "GroupedIn" link is considered. If that
                ' object is not a VeltaNoConnectionPortGroup, the result is Nothing even when a
                ' later linked object would qualify.
                Dim AssociatedGroupedObjects As List(Of VeltaNoObject) = GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "GroupedIn")
                If AssociatedGroupedObjects.Count > 0 Then
                    _CashedAssociatedConnectionPortGroup = TryCast(AssociatedGroupedObjects.Item(0), VeltaNoConnectionPortGroup)
                End If
                ' The flag is set even when no group was found, so an ungrouped port does not
                ' re-query links until AddToLinkCash, RemoveFromLinkCash or ResetCashedValues
                ' clears it.
                _AssociatedConnectionPortGroupCashed = True
            End If
            Return _CashedAssociatedConnectionPortGroup
        End Get
        Set(value As VeltaNoConnectionPortGroup)
            ' Comparing through the getter refreshes the stored group first; assigning the current
            ' group changes no links.
            If value Is AssociatedConnectionPortGroup Then Exit Property
            If True = (value Is Nothing) Then
                ' Nothing removes the link to the group just resolved by the comparison above.
                UnlinkFrom(_CashedAssociatedConnectionPortGroup)
            Else
                ' Goes through this class's LinkWith override, which also resets connection caches
                ' when the port sits on a wire.
                LinkWith(value, "GroupedIn")
            End If
            ' The new group is stored directly and the resolved flag is left as it was; link-cache
            ' notifications clear the flag again.
            _CashedAssociatedConnectionPortGroup = value
        End Set
    End Property

    ''' <summary>
    ''' The group seen as a terminal junction, or Nothing when it is ungrouped or of another type.
    ''' </summary>
    Public ReadOnly Property AssociatedJunction As VeltaNoTerminalJunction
        Get
            Return TryCast(AssociatedConnectionPortGroup, VeltaNoTerminalJunction)
        End Get
    End Property

    ''' <summary>
    ''' The group seen as a PLC IO, or Nothing when it is ungrouped or of another type.
    ''' </summary>
    Public ReadOnly Property AssociatedIO As VeltaNoPLCIO
        Get
            Return TryCast(AssociatedConnectionPortGroup, VeltaNoPLCIO)
        End Get
    End Property

    ''' <summary>
    ''' Holds the represented connection point; the getter re-checks it on every read rather than
    ''' trusting it until a reset.
    ''' </summary>
    Private _LinkedConnectionPoint As VeltaNoConnectionPoint
    Public ReadOnly Property LinkedConnectionPoint As VeltaNoConnectionPoint
        Get
            ' A stored point that is no longer IsValid is discarded and looked up again, so a
            ' removed point is not handed out.
            If _LinkedConnectionPoint Is Nothing OrElse Not _LinkedConnectionPoint.IsValid Then
                _LinkedConnectionPoint = Nothing
                ' When no "Represents" link leads to a connection point, Nothing is not
                ' remembered, so each read repeats this link query.
                Dim LinkedObjects As List(Of VeltaNoObject) = GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "Represents")
                If LinkedObjects.Count > 0 Then
                    ' Only the first linked object is used; if it is not a VeltaNoConnectionPoint
                    ' the result is Nothing.
                    _LinkedConnectionPoint = TryCast(LinkedObjects.Item(0), VeltaNoConnectionPoint)
                End If
            End If
            Return _LinkedConnectionPoint
        End Get
    End Property

    ''' <summary>
    ''' Read and written straight through the "Type" definition on every access, with no local copy;
    ''' IsCompatibleWith depends on this value.
    ''' </summary>
    Public Property Type As String
        Get
            Return [Class].Item("Type", True).GetValue(Me, True)
        End Get
        Set(ByVal value As String)
            [Class].Item("Type", True).SetValue(Me, value, True)
        End Set
    End Property

    ''' <summary>
    ''' Climbs from ParentWorkObject to the nearest ancestor that has a WorkIDProperty. For example,
    ''' if the direct parent has none but its parent does, the grandparent is returned; Nothing
    ''' means no labelled ancestor exists.
    ''' </summary>
    Public ReadOnly Property LabeledParent As VeltaNoWorkObject
        Get
            Dim LabeledParentTmp As VeltaNoWorkObject = ParentWorkObject
            Do
                If LabeledParentTmp Is Nothing Then Exit Do
                ' The loop stops as soon as an ancestor carries a WorkIDProperty; otherwise it
                ' moves one level up.
                If LabeledParentTmp.WorkIDProperty IsNot Nothing Then Exit Do
                LabeledParentTmp = LabeledParentTmp.ParentWorkObject
            Loop Until LabeledParentTmp Is Nothing OrElse LabeledParentTmp.WorkIDProperty IsNot Nothing
            Return LabeledParentTmp
        End Get
    End Property

    ''' <summary>
    ''' This and the following Parent* properties are plain TryCasts of Parent, returning Nothing
    ''' when the parent is of another type.
    ''' </summary>
    Public ReadOnly Property ParentTerminalJunction As VeltaNoTerminalJunction
        Get
            Return TryCast(Parent, VeltaNoTerminalJunction)
        End Get
    End Property

    Public ReadOnly Property ParentConnector As VeltaNoConnector
        Get
            Return TryCast(Parent, VeltaNoConnector)
        End Get
    End Property

    Public ReadOnly Property ParentConnectorPin As VeltaNoConnectorPin
        Get
            Return TryCast(Parent, VeltaNoConnectorPin)
        End Get
    End Property

    ''' <summary>
    ''' Unlike the TryCast properties, this one tests the parent's class hierarchy by the class name
    ''' "Harness element", so it can match any work-object type whose class derives from that name.
    ''' </summary>
    Public ReadOnly Property ParentHarnessElement As VeltaNoWorkObject
        Get
            Select Case True
                ' A missing parent or a parent without a class both yield Nothing before the
                ' subclass test runs.
                Case ParentWorkObject Is Nothing : Return Nothing
                Case ParentWorkObject.Class Is Nothing : Return Nothing
                Case Not ParentWorkObject.Class.IsSubClassOf("Harness element") : Return Nothing
                Case Else : Return ParentWorkObject
            End Select
        End Get
    End Property

    Public ReadOnly Property ParentHarnessSleeving As VeltaNoHarnessSleeving
        Get
            Return TryCast(Parent, VeltaNoHarnessSleeving)
        End Get
    End Property

    ''' <summary>
    ''' Picks the label in a fixed priority order: ground, terminal junction, connector pin, then
    ''' the port's own WorkID. The first matching case wins.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Select Case True
                ' Any port under a ground shows "GND", regardless of its own ID.
                Case ParentGround IsNot Nothing : Return "GND"
                Case ParentTerminalJunction IsNot Nothing
                    Dim ExtendedLabel As String = ""
                    Select Case ParentTerminalJunction.FlowThrough
                        ' A flow-through junction hides the individual port, so the label is the
                        ' junction's alone.
                        Case True : ExtendedLabel &= ParentTerminalJunction.DisplayedLabel(UseExtendedLabel)
                        ' Otherwise the port ID is appended in brackets: a junction labelled "J"
                        ' and a port ID "2" give "J (2)".
                        Case False : ExtendedLabel = ParentTerminalJunction.DisplayedLabel(UseExtendedLabel) & " (" & WorkIDProperty.GetValue(Me, True) & ")"
                    End Select
                    Return ExtendedLabel
                ' A pin port shows only the pin's label.
                Case ParentConnectorPin IsNot Nothing : Return ParentConnectorPin.DisplayedLabel(UseExtendedLabel)
                Case Else
                    ' This branch needs a WorkIDProperty on the port, because its value is read
                    ' unconditionally.
                    Dim ReturnLabel As String = WorkIDProperty.GetValue(Me, True)
                    ' With UseExtendedLabel the parent's label is prefixed: a parent "K1" and a
                    ' port ID "13" give "K1 - 13".
                    If UseExtendedLabel AndAlso Parent IsNot Nothing Then ReturnLabel = Parent.DisplayedLabel() & " - " & ReturnLabel
                    Return ReturnLabel
            End Select
        End Get
    End Property

    Public ReadOnly Property ParentWire As VeltaNoWire
        Get
            Return TryCast(Parent, VeltaNoWire)
        End Get
    End Property

    Public ReadOnly Property ParentSplice As VeltaNoSplice
        Get
            Return TryCast(Parent, VeltaNoSplice)
        End Get
    End Property

    ''' <summary>
    ''' Returns the group only when its TypeClass derives from "Splice junction". This is a
    ''' class-hierarchy test, whereas GetExtendedID and the label code compare the group's Type
    ''' string for equality.
    ''' </summary>
    Public ReadOnly Property AssociatedSplice As VeltaNoConnectionPortGroup
        Get
            Select Case True
                Case AssociatedConnectionPortGroup Is Nothing : Return Nothing
                Case AssociatedConnectionPortGroup.TypeClass Is Nothing : Return Nothing
                Case AssociatedConnectionPortGroup.TypeClass.IsSubClassOf("Splice junction") : Return AssociatedConnectionPortGroup
                Case Else : Return Nothing
            End Select
        End Get
    End Property

    Public ReadOnly Property ParentGround As VeltaNoGround
        Get
            Return TryCast(Parent, VeltaNoGround)
        End Get
    End Property

    ''' <summary>
    ''' Builds the objects a user navigates to from this port: the linked point (or its graphical
    ''' terminal junction), the parent's single-line-diagram work blocks, and the work blocks of
    ''' every connected lug.
    ''' </summary>
    Public Overrides ReadOnly Property NavigationObjects As VeltaNoDictionary
        Get
            Dim ReturnObjects As New VeltaNoDictionary
            If LinkedConnectionPoint IsNot Nothing Then
                Select Case True
                    ' When the point belongs to a graphical terminal junction, the junction is
                    ' returned in place of the point itself.
                    Case LinkedConnectionPoint.ParentGraphicalTerminalJunction IsNot Nothing : ReturnObjects.Add(LinkedConnectionPoint.ParentGraphicalTerminalJunction, "")
                    Case Else : ReturnObjects.Add(LinkedConnectionPoint, "")
                End Select
            End If
            If ParentWorkObject IsNot Nothing Then
                For Each ParentWorkBlock As VeltaNoWorkBlock In ParentWorkObject.LinkedWorkBlocks.List
                    If ParentWorkBlock.SingleLineDiagramBlock Then
                        ' Only blocks flagged SingleLineDiagramBlock are included, and the ID
                        ' check keeps a block from being added twice.
                        If Not ReturnObjects.ContainsKey(ParentWorkBlock.ID) Then ReturnObjects.Add(ParentWorkBlock, "")
                    End If
                Next
            End If
            ' ConnectedTerminationLugs covers both child lugs and lugs linked through
            ' "LugConnection".
            For Each TerminationLug As VeltaNoTerminationLug In ConnectedTerminationLugs.List
                For Each ParentWorkBlock As VeltaNoWorkBlock In TerminationLug.LinkedWorkBlocks.List
                    ReturnObjects.Add(ParentWorkBlock, "")
                Next
            Next

            Return ReturnObjects
        End Get
    End Property

    ''' <summary>
    ''' Returns False here; AddToConnectionPortCollectionIfNeeded skips grouped ports that return
    ''' True when it decides whether this port may be added.
    ''' </summary>
    Public Overridable ReadOnly Property IsBridgeConnectionPort As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' _CashedLabelPropertyDefinition acts as the resolved marker for _CashedLabel. If Item throws,
    ''' the marker stays Nothing and each read retries. If GetValue throws, the marker is kept and
    ''' "" is returned until it is cleared.
    ''' </summary>
    Private _CashedLabel As String = ""
    Private _CashedLabelPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Public Property Label As String
        Get
            If _CashedLabelPropertyDefinition Is Nothing Then
                Try
                    _CashedLabelPropertyDefinition = [Class].Item("Label", True)
                    _CashedLabel = _CashedLabelPropertyDefinition.GetValue(Me, True)
                Catch ex As Exception
                    _CashedLabel = ""
                End Try
            End If
            Return _CashedLabel
        End Get
        Set(ByVal value As String)
            ' Writes through the definition and then clears it, so the next get re-reads the label
            ' and replaces _CashedLabel.
            _CashedLabelPropertyDefinition = [Class].Item("Label", True)
            _CashedLabelPropertyDefinition.SetValue(Me, value, True)
            _CashedLabelPropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Built on first read from child work objects only. While built, AddObjectToChildrenCashes and
    ''' RemoveObjectFromChildrenCashes keep it in step; neither reset override in this class clears
    ''' it.
    ''' </summary>
    Private _CashedChildrenTerminationLugs As VeltaNoDictionary = Nothing
    Public ReadOnly Property ChildrenTerminationLugs As VeltaNoDictionary
        Get
            If _CashedChildrenTerminationLugs Is Nothing Then
                _CashedChildrenTerminationLugs = New VeltaNoDictionary
                ' ChildrenWorkObjects is filtered to lugs by TryCast, so other child kinds are
                ' ignored.
                For Each WorkChild As VeltaNoWorkObject In ChildrenWorkObjects.List
                    Dim ChildTerminationLug As VeltaNoTerminationLug = TryCast(WorkChild, VeltaNoTerminationLug)
                    If ChildTerminationLug IsNot Nothing Then _CashedChildrenTerminationLugs.Add(ChildTerminationLug, "")
                Next
            End If
            Return _CashedChildrenTerminationLugs
        End Get
    End Property

    ''' <summary>
    ''' Holds child lugs plus lugs reached by TO "LugConnection" links. ResetCashedValues and
    ''' ResetCachedLinksAndObjects clear it; AddToLinkCash does not.
    ''' </summary>
    Private _CashedConnectedTerminationLugs As VeltaNoDictionary = Nothing
    Public ReadOnly Property ConnectedTerminationLugs As VeltaNoDictionary
        Get
            If _CashedConnectedTerminationLugs Is Nothing Then
                _CashedConnectedTerminationLugs = New VeltaNoDictionary
                For Each WorkChild As VeltaNoWorkObject In ChildrenWorkObjects.List
                    Dim ChildTerminationLug As VeltaNoTerminationLug = TryCast(WorkChild, VeltaNoTerminationLug)
                    If ChildTerminationLug IsNot Nothing Then _CashedConnectedTerminationLugs.Add(ChildTerminationLug, "")
                Next
                ' The second pass adds lugs attached through links rather than through ownership.
                For Each LinkedObject As VeltaNoObject In GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.TO, "LugConnection")
                    Dim ConnectedTerminationLug As VeltaNoTerminationLug = TryCast(LinkedObject, VeltaNoTerminationLug)
                    If ConnectedTerminationLug IsNot Nothing Then _CashedConnectedTerminationLugs.Add(ConnectedTerminationLug, "")
                Next
            End If
            Return _CashedConnectedTerminationLugs
        End Get
    End Property

    ''' <summary>
    ''' Resolved marker for _AssociatedConnector, needed because Nothing is a valid answer.
    ''' </summary>
    Private _AssociatedConnectorCashed As Boolean = False
    Private _AssociatedConnector As VeltaNoConnector = Nothing
    Public Property AssociatedConnector As VeltaNoConnector
        Get
            If Not _AssociatedConnectorCashed Then
                _AssociatedConnector = Nothing
                ' Takes the first FROM "IsIncludedIn" linked object that is a connector, skipping
                ' non-connectors. The group getter, by contrast, looks only at the very first
                ' link.
                For Each LinkedConnector As VeltaNoObject In Me.LinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "IsIncludedIn").List
                    _AssociatedConnector = TryCast(LinkedConnector, VeltaNoConnector)
                    If _AssociatedConnector IsNot Nothing Then Exit For
                Next
                _AssociatedConnectorCashed = True
            End If
            Return _AssociatedConnector
        End Get
        Set(value As VeltaNoConnector)
            ' Assigning the connector already linked does nothing.
            If value Is AssociatedConnector Then Exit Property
            If True = (value Is Nothing) Then
                ' Nothing removes every FROM "IsIncludedIn" link to a connector, not just the one
                ' the getter returned.
                For Each LinkedConnector As VeltaNoObject In Me.LinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "IsIncludedIn").List
                    Dim TmpAssociatedConnectors As VeltaNoConnector = TryCast(LinkedConnector, VeltaNoConnector)
                    If TmpAssociatedConnectors IsNot Nothing Then UnlinkFrom(TmpAssociatedConnectors, VeltaNoRelationalLink.LinkDirections.FROM, "IsIncludedIn")
                Next
            Else
                LinkWith(value, "IsIncludedIn")
            End If
            ' The resolved flag is cleared instead of storing value, so the next read reflects
            ' whatever links exist after LinkWith or UnlinkFrom.
            _AssociatedConnectorCashed = False
        End Set
    End Property

    ''' <summary>
    ''' When a property definition changes, each stored definition that is the same instance is
    ''' dropped, which forces the numbering format or label to be re-read on the next access.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        If ReferencePropertyDefinition Is _CashedAssociatedNumberingFormatPropertyDefinition Then
            _CashedAssociatedNumberingFormatPropertyDefinition = Nothing
        End If
        If ReferencePropertyDefinition Is _CashedLabelPropertyDefinition Then
            _CashedLabelPropertyDefinition = Nothing
        End If
    End Sub

    ''' <summary>
    ''' If the base returns False, this class leaves its fields as they are and passes False on.
    ''' Otherwise it clears the point, group, numbering-format, label, connected-lug and connector
    ''' state, but not _CashedChildrenTerminationLugs.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _LinkedConnectionPoint = Nothing
        _AssociatedConnectionPortGroupCashed = False
        _CashedAssociatedNumberingFormatPropertyDefinition = Nothing
        _CashedLabelPropertyDefinition = Nothing
        _CashedConnectedTerminationLugs = Nothing
        _AssociatedConnectorCashed = False
        Return True
    End Function

    ''' <summary>
    ''' Any link change can alter "Represents" or "GroupedIn", so both of those lookups are
    ''' invalidated; the connector and lug state waits for a reset.
    ''' </summary>
    Public Overrides Sub AddToLinkCash(ByVal LinkToAdd As VeltaNoRelationalLink)
        MyBase.AddToLinkCash(LinkToAdd)
        _LinkedConnectionPoint = Nothing
        _AssociatedConnectionPortGroupCashed = False
    End Sub

    ''' <summary>
    ''' Mirror of AddToLinkCash for a removed link.
    ''' </summary>
    Public Overrides Sub RemoveFromLinkCash(ByVal LinkToRemove As VeltaNoRelationalLink)
        MyBase.RemoveFromLinkCash(LinkToRemove)
        _LinkedConnectionPoint = Nothing
        _AssociatedConnectionPortGroupCashed = False
    End Sub

    ''' <summary>
    ''' Dispatches a named query to the matching helper and fills either ResultList or SingleResult.
    ''' Names built with .ToUpper are upper-case constants, so BaseQuery must be upper case to
    ''' match, e.g. "GETCONNECTEDWIRES". Unknown names fall through to the base.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim ResultList As New List(Of VeltaNoObject)
        Select Case BaseQuery
            Case "CONNECTEDTO" 'Select all objects connected to this port
            ' FlowThrough from the parameters is forwarded to the connection-point traversal.
            Case "CONNECTEDTHROUGHCONNECTIONS" : QueryResult.ResultList = GetConnectedThroughConnections(QueryParameters.FlowThrough)
            Case "EXTENDEDID" : QueryResult.SingleResult = GetExtendedID()
            Case "GETWIRES" 'Return the main wire associated to this port
            Case "GROUPEDIN" : QueryResult.ResultList = GroupedIn()
            ' Both names are aliases for the same net lookup.
            Case "GETNET", "GETEQUIPOTENTIAL" : QueryResult.ResultList = GetNet()
            ' Accepts both "LABELEDPARENT" and "GETLABELEDPARENT".
            Case "LABELEDPARENT", "GetLabeledParent".ToUpper : QueryResult.ResultList = GetLabeledParent()
            Case "GETCONNECTIONPOINT" : QueryResult.ResultList = GetConnectionPoint()
            Case "GetConnectedThroughWire".ToUpper, "GetConnectedThroughWires".ToUpper : QueryResult.ResultList = GetConnectedThroughWire()
            Case "GetTerminalSideLabelForPort".ToUpper : QueryResult.SingleResult = GetTerminalSideLabelForPort()
            Case "GetConnectedWires".ToUpper : QueryResult.ResultList = GetConnectedWires()
            Case "GetAssociatedConnector".ToUpper : QueryResult.ResultList = GetAssociatedConnector()
            ' The base result replaces QueryResult entirely for names not handled here.
            Case Else : QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    ''' <summary>
    ''' Unlike the AssociatedConnector property, this returns every connector reached by FROM
    ''' "IsIncludedIn", not just the first.
    ''' </summary>
    Private Function GetAssociatedConnector() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        For Each LinkedConnector As VeltaNoObject In Me.LinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "IsIncludedIn").List
            Dim TmpAssociatedConnectors As VeltaNoConnector = TryCast(LinkedConnector, VeltaNoConnector)
            If TmpAssociatedConnectors IsNot Nothing Then ReturnList.Add(TmpAssociatedConnectors)
        Next
        Return ReturnList
    End Function

    ''' <summary>
    ''' Looks the port up in the root's WireListByConnectedPorts map. It returns an empty list when
    ''' there is no root or no entry, and skips wires that are not VeltaNoObject instances.
    ''' </summary>
    Private Function GetConnectedWires() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        If RootWorkObject Is Nothing Then Return ReturnList
        If RootWorkObject.WireListByConnectedPorts.ContainsKey(Me) Then
            For Each ConnectedWire As IVeltaNoBasicWire In RootWorkObject.WireListByConnectedPorts.Item(Me).List
                Dim ConnectedWireAsObject As VeltaNoObject = TryCast(ConnectedWire, VeltaNoObject)
                If ConnectedWireAsObject IsNot Nothing Then
                    ReturnList.Add(ConnectedWireAsObject)
                End If
            Next
        End If
        Return ReturnList
    End Function

    ''' <summary>
    ''' Returns the terminal strip's side A or side B label depending on which side port of the
    ''' parent junction this port is. It returns "" when the port is not under a junction in a strip
    ''' or is on neither side.
    ''' </summary>
    Public Function GetTerminalSideLabelForPort() As String
        If ParentTerminalJunction Is Nothing Then Return ""
        If ParentTerminalJunction.ParentTerminalStrip Is Nothing Then Return ""
        Select Case True
            Case ParentTerminalJunction.GetSidePort(VeltaNoTerminalStrip.Sides.A) Is Me : Return ParentTerminalJunction.ParentTerminalStrip.GetSideALabel
            Case ParentTerminalJunction.GetSidePort(VeltaNoTerminalStrip.Sides.B) Is Me : Return ParentTerminalJunction.ParentTerminalStrip.GetSideBLabel
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Lists the ports at the other ends of every wire attached to this port. Because a List is
    ''' used, a port reached through two wires appears twice.
    ''' </summary>
    Private Function GetConnectedThroughWire() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        If RootWorkObject Is Nothing Then Return ReturnList
        If RootWorkObject.WireListByConnectedPorts.ContainsKey(Me) Then
            For Each LinkedWire As VeltaNoBaseObject In RootWorkObject.WireListByConnectedPorts.Item(Me).List
                Dim LinkedVeltaNoWire As IVeltaNoBasicWire = TryCast(LinkedWire, IVeltaNoBasicWire)
                If LinkedVeltaNoWire IsNot Nothing Then
                    ' The loop variable casts each ConnectedPorts entry to VeltaNoConnectionPort.
                    For Each ConnectedConnectionPort As VeltaNoConnectionPort In LinkedVeltaNoWire.ConnectedPorts.List
                        If ConnectedConnectionPort IsNot Me Then
                            ReturnList.Add(ConnectedConnectionPort)
                        End If
                    Next
                End If
            Next
        End If
        Return ReturnList
    End Function

    ''' <summary>
    ''' The query helpers in this block wrap a single result into a list of zero or one item, as
    ''' ResultList expects.
    ''' </summary>
    Private Function GetConnectionPoint() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        If LinkedConnectionPoint IsNot Nothing Then ReturnList.Add(LinkedConnectionPoint)
        Return ReturnList
    End Function

    Private Function GetLabeledParent() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        Dim LabeledParentObject As VeltaNoWorkObject = LabeledParent
        If LabeledParentObject IsNot Nothing Then ReturnList.Add(LabeledParentObject)
        Return ReturnList
    End Function

    Private Function GetNet() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        Dim AssociatedNet As VeltaNoEquipotential = ConnectedNet()
        If AssociatedNet IsNot Nothing Then ReturnList.Add(AssociatedNet)
        Return ReturnList
    End Function

    ''' <summary>
    ''' Finds the equipotential for this port. In a flow-through group it returns the first net
    ''' found on any port of the extended group (this port's own point is consulted only through
    ''' that list). Otherwise it returns only the net of this port's own point.
    ''' </summary>
    Public Function ConnectedNet() As VeltaNoEquipotential
        If AssociatedConnectionPortGroup IsNot Nothing AndAlso AssociatedConnectionPortGroup.FlowThrough Then
            ' GetExtendedGroupedConnectionPorts order decides which net wins if grouped points
            ' disagree.
            For Each GroupedConnectionPort As VeltaNoConnectionPort In AssociatedConnectionPortGroup.GetExtendedGroupedConnectionPorts.List
                If GroupedConnectionPort.LinkedConnectionPoint IsNot Nothing Then
                    If GroupedConnectionPort.LinkedConnectionPoint.AssociatedNet IsNot Nothing Then
                        Return GroupedConnectionPort.LinkedConnectionPoint.AssociatedNet
                    End If
                End If
            Next
        Else
            If LinkedConnectionPoint IsNot Nothing Then
                If LinkedConnectionPoint.AssociatedNet IsNot Nothing Then
                    Return LinkedConnectionPoint.AssociatedNet
                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Zero-or-one list form of AssociatedConnectionPortGroup for the "GROUPEDIN" query.
    ''' </summary>
    Public Function GroupedIn() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        If AssociatedConnectionPortGroup IsNot Nothing Then ReturnList.Add(AssociatedConnectionPortGroup)
        Return ReturnList
    End Function

    ''' <summary>
    ''' Builds an identifier that is unique across the project, choosing the first case that
    ''' applies: junction, connector pin, splice group, ground, then the labelled parent plus the
    ''' port ID.
    ''' </summary>
    Public Function GetExtendedID() As String
        Dim ReturnID As String = ""
        Select Case True
            Case AssociatedJunction IsNot Nothing
                Select Case True
                    ' A junction outside a strip gives "Location - Junction"; inside a strip the
                    ' strip label is inserted, e.g. "L1 - X1 - 3". ParentLocation must exist in
                    ' both branches.
                    Case AssociatedJunction.ParentTerminalStrip Is Nothing : ReturnID = AssociatedJunction.ParentLocation.DisplayedLabel(False) & " - " & AssociatedJunction.DisplayedLabel(False)
                    Case Else : ReturnID = AssociatedJunction.ParentLocation.DisplayedLabel(False) & " - " & AssociatedJunction.ParentTerminalStrip.DisplayedLabel(False) & " - " & AssociatedJunction.DisplayedLabel(False)
                End Select
            Case ParentConnectorPin IsNot Nothing : ReturnID = ParentConnectorPin.DisplayedLabelV2(, , "-")
            ' This is an exact string comparison of the group's Type with "Splice junction".
            Case AssociatedConnectionPortGroup IsNot Nothing AndAlso AssociatedConnectionPortGroup.Type = "Splice junction" : ReturnID = DisplayedLabelForSpliceConnectionPort(, , "-")
            Case ParentGround IsNot Nothing : ReturnID = "GND"
            Case Else
                If ParentWorkObject IsNot Nothing Then
                    If ParentWorkObject.WorkIDProperty IsNot Nothing Then
                        ReturnID = ParentWorkObject.DisplayedLabel(False)
                        ' The parent label may be altered by PrefixParentIdIfRequired before the
                        ' port ID is appended.
                        ReturnID = ParentWorkObject.PrefixParentIdIfRequired(ReturnID)
                    End If
                End If
                If WorkIDProperty IsNot Nothing Then
                    If ReturnID <> "" Then
                        ' With parent label "K1" and port ID "A1" the result is "K1 - A1"; without
                        ' a labelled parent it is just "A1".
                        ReturnID &= " - " & WorkIDProperty.GetValue(Me, True)
                    Else
                        ReturnID = WorkIDProperty.GetValue(Me, True)
                    End If
                End If
        End Select
        Return ReturnID
    End Function

    ''' <summary>
    ''' List form of ConnectedThroughConnections for the query interface.
    ''' </summary>
    Private Function GetConnectedThroughConnections(Optional ByVal FlowThrough As Boolean = True) As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        For Each ThroughConnection As VeltaNoConnectionPort In ConnectedThroughConnections(FlowThrough).List
            ReturnList.Add(ThroughConnection)
        Next
        Return ReturnList
    End Function

    ''' <summary>
    ''' Asks the linked point for its connected points and maps each back to the port it represents.
    ''' It excludes this port's own point and points that represent no port, and returns an empty
    ''' dictionary when there is no linked point.
    ''' </summary>
    Public Function ConnectedThroughConnections(Optional ByVal FlowThrough As Boolean = True, Optional ByVal ThrougConnectionsOnly As Boolean = False) As VeltaNoDictionary
        Dim ReturnList As New VeltaNoDictionary
        If LinkedConnectionPoint Is Nothing Then Return ReturnList
        For Each TmpConnectionPoint As VeltaNoConnectionPoint In LinkedConnectionPoint.GetConnectedConnectionPoints(FlowThrough:=FlowThrough, ThrougConnectionsOnly:=ThrougConnectionsOnly)
            If Not TmpConnectionPoint Is LinkedConnectionPoint And TmpConnectionPoint.RepresentedConnectionPort IsNot Nothing Then ReturnList.Add(TmpConnectionPoint.RepresentedConnectionPort, "")
        Next

        Return ReturnList
    End Function

    ''' <summary>
    ''' Narrows the candidate target ports in stages before the base filter runs. It matches grouped
    ''' against ungrouped, then group Type, then keeps a group together once a sibling is mapped,
    ''' and finally matches by linked port ID or default label.
    ''' </summary>
    Protected Overrides Function FilterObjectsToMap(ByVal SourceObject As VeltaNoWorkObject, ByVal PotentialObjectsToMapTo As VeltaNoDictionary, ByVal SinkingOperation As VeltaNoPropertyDefinition.MappingOperations, ByVal MappedObjects As System.Collections.Generic.Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject)) As VeltaNoDictionary
        ' Index loops run backwards so that Remove does not shift entries still to be visited.
        For PortIndex As Integer = PotentialObjectsToMapTo.Count - 1 To 0 Step -1
            Dim TmpPort As VeltaNoConnectionPort = PotentialObjectsToMapTo.List.Item(PortIndex)
            ' A candidate is kept only when it is grouped exactly when this port is; e.g. a
            ' grouped source removes every ungrouped candidate.
            If (AssociatedConnectionPortGroup Is Nothing) = (TmpPort.AssociatedConnectionPortGroup Is Nothing) Then Continue For
            PotentialObjectsToMapTo.Remove(TmpPort)
        Next
        If AssociatedConnectionPortGroup IsNot Nothing Then
            For PortIndex As Integer = PotentialObjectsToMapTo.Count - 1 To 0 Step -1
                Dim TmpPort As VeltaNoConnectionPort = PotentialObjectsToMapTo.List.Item(PortIndex)
                Select Case True
                    Case TmpPort.AssociatedConnectionPortGroup Is Nothing : PotentialObjectsToMapTo.Remove(TmpPort)
                    ' Group types must match as strings.
                    Case TmpPort.AssociatedConnectionPortGroup.Type <> AssociatedConnectionPortGroup.Type : PotentialObjectsToMapTo.Remove(TmpPort)
                    Case Else
                End Select
            Next
            For Each TmpPort As VeltaNoConnectionPort In AssociatedConnectionPortGroup.ConnectionPorts.List
                If TmpPort Is Me Then Continue For
                ' If a sibling in this port's group already appears as a mapping target, only
                ' candidates whose group is this same group object are kept.
                If MappedObjects.ContainsValue(TmpPort) Then
                    For PortIndex As Integer = PotentialObjectsToMapTo.Count - 1 To 0 Step -1
                        Dim CurrentPort As VeltaNoConnectionPort = PotentialObjectsToMapTo.List.Item(PortIndex)
                        If CurrentPort.AssociatedConnectionPortGroup Is AssociatedConnectionPortGroup Then Continue For
                        PotentialObjectsToMapTo.Remove(CurrentPort)
                    Next
                End If
            Next
        End If

        If LinkedConnectionPoint IsNot Nothing Then
            Dim NewPotentialObjectsToMapTo As New VeltaNoDictionary
            Select Case True
                ' A non-blank LinkedPortObjectID takes precedence over DefaultLabel; the
                ' DefaultLabel match is trimmed and case-insensitive, so " a1 " matches "A1".
                Case LinkedConnectionPoint.LinkedPortObjectID.Trim <> ""
                    For Each NavigatedObject As VeltaNoWorkObject In PotentialObjectsToMapTo.List
                        Dim NavigatedVeltaNoConnectionPort As VeltaNoConnectionPort = TryCast(NavigatedObject, VeltaNoConnectionPort)
                        If NavigatedVeltaNoConnectionPort.ObjectID.Trim = LinkedConnectionPoint.LinkedPortObjectID.Trim Then NewPotentialObjectsToMapTo.Add(NavigatedVeltaNoConnectionPort, "")
                    Next
                Case LinkedConnectionPoint.DefaultLabel.Trim <> ""
                    For Each NavigatedObject As VeltaNoWorkObject In PotentialObjectsToMapTo.List
                        Dim NavigatedVeltaNoConnectionPort As VeltaNoConnectionPort = TryCast(NavigatedObject, VeltaNoConnectionPort)
                        ' Candidates without a WorkIDProperty cannot match by label and are
                        ' skipped.
                        If NavigatedVeltaNoConnectionPort.WorkIDProperty Is Nothing Then Continue For
                        If NavigatedVeltaNoConnectionPort.WorkIDProperty.GetValue(NavigatedVeltaNoConnectionPort, True).Trim.ToUpper = LinkedConnectionPoint.DefaultLabel.Trim.ToUpper Then NewPotentialObjectsToMapTo.Add(NavigatedVeltaNoConnectionPort, "")
                    Next
            End Select
            ' When neither key matches any candidate, the earlier candidate set is kept, so this
            ' stage can narrow the candidates but never empties them.
            If NewPotentialObjectsToMapTo.Count > 0 Then
                PotentialObjectsToMapTo = New VeltaNoDictionary(NewPotentialObjectsToMapTo)
            End If
        End If

        Return MyBase.FilterObjectsToMap(SourceObject, PotentialObjectsToMapTo, SinkingOperation, MappedObjects)
    End Function

    ''' <summary>
    ''' Returns True when an "INPUT" port meets an "INPUT" point or an "OUTPUT" port meets an
    ''' "OUTPUT" point. Any other port type, including blank, is compatible with every point.
    ''' Comparison is trimmed and case-insensitive, so port "output" against point "Input" gives
    ''' False.
    ''' </summary>
    Public Function IsCompatibleWith(ByVal ConnectionPoint As VeltaNoConnectionPoint) As Boolean
        Select Case Type.Trim.ToUpper
            Case "INPUT" : If ConnectionPoint.Type.Trim.ToUpper = "INPUT" Then Return True
            Case "OUTPUT" : If ConnectionPoint.Type.Trim.ToUpper = "OUTPUT" Then Return True
            Case Else : Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Part of a grouped-connection walk shared with the port group. It uses the ID set to stop
    ''' revisits and returns ProcessedConnections unchanged, possibly Nothing, when the port is
    ''' already seen, ungrouped, or in a group that is not FlowThrough.
    ''' </summary>
    Public Function GetGroupedConnections(ByVal ProcessedPortsAndConnectionpoints As HashSet(Of String), ByRef AssociatedEquipotentials As VeltaNoGroupedConnectionsNetList, Optional ByVal ProcessedConnections As List(Of VeltaNoConnection) = Nothing, Optional ByRef ConnectedConnectionPorts As VeltaNoDictionary = Nothing) As List(Of VeltaNoConnection)
        If ProcessedPortsAndConnectionpoints.Contains(ID) Then Return ProcessedConnections
        ProcessedPortsAndConnectionpoints.Add(ID)
        ' ByRef, so a dictionary created here is visible to the caller.
        If ConnectedConnectionPorts Is Nothing Then ConnectedConnectionPorts = New VeltaNoDictionary
        If AssociatedConnectionPortGroup Is Nothing Then Return ProcessedConnections
        If Not AssociatedConnectionPortGroup.FlowThrough Then Return ProcessedConnections
        ' The group continues the walk with the same ID set, so ports and points it visits are not
        ' processed again.
        ProcessedConnections = AssociatedConnectionPortGroup.GetGroupedConnections(ProcessedPortsAndConnectionpoints, AssociatedEquipotentials, ProcessedConnections, ConnectedConnectionPorts)
        ' This port is recorded only after its group has been walked.
        ConnectedConnectionPorts.Add(Me, "")
        Return ProcessedConnections
    End Function

    ''' <summary>
    ''' Ports not under a terminal junction are always added. Under a junction, the port is refused
    ''' when any non-bridge port of the junction is already in the collection, or when the junction
    ''' has a non-bridge port but no ParentTerminal.
    ''' </summary>
    Public Sub AddToConnectionPortCollectionIfNeeded(ByRef ConnectedConnectionPorts As VeltaNoDictionary)
        Dim IsSuitableConnectionPort As Boolean = True
        ' This local shadows the ParentTerminalJunction property but holds the same TryCast.
        Dim ParentTerminalJunction As VeltaNoTerminalJunction = TryCast(Parent, VeltaNoTerminalJunction)
        If ParentTerminalJunction IsNot Nothing Then
            For Each TmpGroupedConnectionPort As VeltaNoConnectionPort In ParentTerminalJunction.GroupedConnectionPorts.List
                If TmpGroupedConnectionPort.IsBridgeConnectionPort Then Continue For
                If ConnectedConnectionPorts.ContainsKey(TmpGroupedConnectionPort.ID) OrElse ParentTerminalJunction.ParentTerminal Is Nothing Then
                    IsSuitableConnectionPort = False
                    Exit For
                End If
            Next
        End If
        If IsSuitableConnectionPort Then ConnectedConnectionPorts.Add(Me, "")
    End Sub

    ''' <summary>
    ''' Finds the port on the other side of this one. It first looks in a non-flow-through group of
    ''' exactly two ports; if that fails and the point's work block has WireNumberingFollowThrough,
    ''' it asks the block for the point opposite the first connection. It returns Nothing otherwise.
    ''' </summary>
    Public Function GetOpposedConnectionPort() As VeltaNoConnectionPort
        If AssociatedConnectionPortGroup IsNot Nothing AndAlso Not AssociatedConnectionPortGroup.FlowThrough AndAlso AssociatedConnectionPortGroup.GroupedConnectionPorts.Count = 2 Then
            For Each TmpConnectionPort As VeltaNoConnectionPort In AssociatedConnectionPortGroup.GroupedConnectionPorts.List
                If TmpConnectionPort Is Me Then Continue For
                ' With exactly two grouped ports, the first one that is not Me is the other port.
                Return TmpConnectionPort
            Next
        End If

        If LinkedConnectionPoint IsNot Nothing AndAlso LinkedConnectionPoint.ParentWorkBlock IsNot Nothing AndAlso LinkedConnectionPoint.ParentWorkBlock.WireNumberingFollowThrough Then
            Dim ConnectionPoints As Dictionary(Of VeltaNoConnectionPoint, VeltaNoConnection) = LinkedConnectionPoint.GetConnectedConnections(False)
            If ConnectionPoints.Count > 0 Then
                ' Only the first entry of the connected-connections dictionary is used to find the
                ' opposite side.
                Dim TmpConnection As VeltaNoConnection = ConnectionPoints.Values(0)
                Dim TmpConnectionPoint As VeltaNoConnectionPoint = ConnectionPoints.Keys(0)
                ' The connection's orientation relative to the point's top-level graphical parent
                ' decides which point counts as opposite.
                Dim OpposedConnectionpoint As VeltaNoConnectionPoint = LinkedConnectionPoint.ParentWorkBlock.GetOpposedConnectionPoint(TmpConnection, LinkedConnectionPoint, TmpConnection.Orientation(LinkedConnectionPoint.TopLevelParentGraphicalObject))
                If OpposedConnectionpoint IsNot Nothing AndAlso OpposedConnectionpoint.RepresentedConnectionPort IsNot Nothing Then
                    Return OpposedConnectionpoint.RepresentedConnectionPort
                End If
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Clears the link-derived connected-lug list and connector lookup after the base reset
    ''' succeeds.
    ''' </summary>
    Public Overrides Function ResetCachedLinksAndObjects(Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCachedLinksAndObjects(AlreadyResetObjects) Then Return False
        _CashedConnectedTerminationLugs = Nothing
        _AssociatedConnectorCashed = False
        Return True
    End Function

    ''' <summary>
    ''' Resets the graphical connections grouped at this port's point position. It stops quietly
    ''' when the point is missing, no longer valid, or has no position list.
    ''' </summary>
    Public Sub ResetCashedValuesForAssociatedConnections()
        If LinkedConnectionPoint Is Nothing Then Exit Sub
        If Not LinkedConnectionPoint.IsValid Then Exit Sub
        ' The position list is keyed by the point's index on its top-level graphical object.
        Dim ConnectionPointPositionList As VeltaNoDictionary = LinkedConnectionPoint.TopLevelParentGraphicalObject.ConnectionPointPositionList.Item(LinkedConnectionPoint.Index(LinkedConnectionPoint.TopLevelParentGraphicalObject))
        If ConnectionPointPositionList Is Nothing Then Exit Sub
        For Each AssociatedConnection As VeltaNoConnection In LinkedConnectionPoint.GetGroupedConnections(ConnectionPointPositionList)
            ' False is passed, so the connections' own child caches are left alone.
            AssociatedConnection.ResetCashedValues(False)
        Next
    End Sub

    ''' <summary>
    ''' After linking, when this port sits on a wire, the grouped connections of both this port and
    ''' a destination port are reset so they see the new link.
    ''' </summary>
    Public Overrides Function LinkWith(ByVal DestinationObject As VeltaNoObject, Optional ByVal CardinalityRuleName As String = "", Optional ByVal ContextualLink As VeltaNoRelationalLink = Nothing, Optional ByVal ApplyCardinalityRules As Boolean = True) As VeltaNoRelationalLink
        Dim ReturnedLink As VeltaNoRelationalLink = MyBase.LinkWith(DestinationObject, CardinalityRuleName, ContextualLink, ApplyCardinalityRules)
        If ParentWire IsNot Nothing Then ResetCashedValuesForAssociatedConnections()
        Dim OpposedConnectionPort As VeltaNoConnectionPort = TryCast(DestinationObject, VeltaNoConnectionPort)
        If OpposedConnectionPort IsNot Nothing AndAlso ParentWire IsNot Nothing Then
            OpposedConnectionPort.ResetCashedValuesForAssociatedConnections()
        End If
        Return ReturnedLink
    End Function

    ''' <summary>
    ''' Same cache resets as LinkWith, applied after an unlink.
    ''' </summary>
    Public Overrides Function UnlinkFrom(ByVal DestinationObject As VeltaNoObject, Optional ByVal Direction As VeltaNoRelationalLink.LinkDirections = VeltaNoRelationalLink.LinkDirections.NONE, Optional ByVal CardinalityRuleName As String = "", Optional ByVal RaiseRefresh As Boolean = True) As Boolean
        Dim ReturnedValue As Boolean = MyBase.UnlinkFrom(DestinationObject, Direction, CardinalityRuleName, RaiseRefresh)
        If ParentWire IsNot Nothing Then ResetCashedValuesForAssociatedConnections()
        Dim OpposedConnectionPort As VeltaNoConnectionPort = TryCast(DestinationObject, VeltaNoConnectionPort)
        If OpposedConnectionPort IsNot Nothing AndAlso ParentWire IsNot Nothing Then
            OpposedConnectionPort.ResetCashedValuesForAssociatedConnections()
        End If
        Return ReturnedValue
    End Function

    ''' <summary>
    ''' Depth-first wire renumbering across nets. ProcessedPorts stops revisiting a port and
    ''' ProcessedNets stops renumbering a net twice; both are ByRef so one set is shared by the
    ''' whole walk. CurrentNumberingFormat and StartPort travel down the recursion and can be
    ''' replaced where a port's point defines its own format.
    ''' </summary>
    Public Sub RenumberConnectedNet(Optional ByVal StartPort As VeltaNoConnectionPort = Nothing, Optional ByRef ProcessedNets As VeltaNoDictionary = Nothing, Optional ByRef ProcessedPorts As VeltaNoDictionary = Nothing, Optional ByRef CurrentNumberingFormat As VeltaNoNumberingFormat = Nothing)
        If ProcessedPorts Is Nothing Then ProcessedPorts = New VeltaNoDictionary
        If ProcessedPorts.ContainsKey(ID) Then Exit Sub
        ProcessedPorts.Add(Me, "")
        ' On the first call the walk starts at this port.
        If StartPort Is Nothing Then StartPort = Me
        If LinkedConnectionPoint IsNot Nothing AndAlso LinkedConnectionPoint.AssociatedNumberingFormat IsNot Nothing Then
            CurrentNumberingFormat = LinkedConnectionPoint.AssociatedNumberingFormat
            ' A point with its own format restarts numbering here: a walk from A with no format
            ' that reaches B, whose point has format F, uses F from B onwards with B as StartPort.
            StartPort = Me
        End If
        If CurrentNumberingFormat Is Nothing Then
            Dim IONumberingFormat As VeltaNoNumberingFormat = GetIOConnectionNumberingFormat()
            Select Case True
                ' Fallback order when nothing was inherited: StartPort's point format, then
                ' StartPort's own property, then the IO group's class setting; with none of these
                ' the walk ends at this port.
                Case StartPort.LinkedConnectionPoint IsNot Nothing AndAlso StartPort.LinkedConnectionPoint.AssociatedNumberingFormat IsNot Nothing : CurrentNumberingFormat = StartPort.LinkedConnectionPoint.AssociatedNumberingFormat
                Case StartPort.AssociatedNumberingFormat IsNot Nothing : CurrentNumberingFormat = StartPort.AssociatedNumberingFormat
                Case IONumberingFormat IsNot Nothing : CurrentNumberingFormat = IONumberingFormat
                Case Else : Exit Sub
            End Select
        End If

        If ProcessedNets Is Nothing Then ProcessedNets = New VeltaNoDictionary
        Dim EquiNet As VeltaNoEquipotential = ConnectedNet()
        If EquiNet IsNot Nothing AndAlso Not ProcessedNets.ContainsKey(EquiNet.ID) Then
            Dim ConnectedPorts As VeltaNoDictionary = EquiNet.GetNoneFlowThroughConnectedPorts()
            ' Nets with fewer than three non-flow-through ports are always renumbered; larger nets
            ' (e.g. four ports) only when the format sets NumberConnectionWeb.
            If ConnectedPorts.Count < 3 OrElse CurrentNumberingFormat.NumberConnectionWeb Then
                EquiNet.Renumber(StartPort, CurrentNumberingFormat)
                ' The net is marked after renumbering, so the recursive calls below do not
                ' renumber it again.
                ProcessedNets.Add(EquiNet, "")
                ' Ports are visited in position order; ports without a linked point are dropped by
                ' the sort and so are not recursed into.
                Dim OrderedConnectedPorts As SortedList(Of String, VeltaNoConnectionPort) = SortConnectionPortsOnPosition(ConnectedPorts)
                For Each TmpItem As KeyValuePair(Of String, VeltaNoConnectionPort) In OrderedConnectedPorts
                    Dim TmpConnectionPort As VeltaNoConnectionPort = TmpItem.Value
                    TmpConnectionPort.RenumberConnectedNet(StartPort, ProcessedNets, ProcessedPorts, CurrentNumberingFormat)
                Next
            End If
        End If

        ' With Fallowthrough the walk also crosses to the opposed port, but only when that port's
        ' net has the same Class object as this port's net.
        If CurrentNumberingFormat.Fallowthrough Then
            Dim OpposedConnectionPort As VeltaNoConnectionPort = GetOpposedConnectionPort()
            If OpposedConnectionPort IsNot Nothing Then
                If OpposedConnectionPort.ConnectedNet IsNot Nothing Then
                    If EquiNet IsNot Nothing AndAlso OpposedConnectionPort.ConnectedNet.Class Is EquiNet.Class Then
                        OpposedConnectionPort.RenumberConnectedNet(StartPort, ProcessedNets, ProcessedPorts, CurrentNumberingFormat)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Resolves the numbering format named by the group class's "Connection numbering format"
    ''' setting. It returns Nothing when the port is ungrouped, the setting is missing, or the path
    ''' does not resolve to a format.
    ''' </summary>
    Private Function GetIOConnectionNumberingFormat() As VeltaNoNumberingFormat
        Dim ReturnNumberingFormat As VeltaNoNumberingFormat = Nothing
        If AssociatedConnectionPortGroup Is Nothing Then Return Nothing
        Dim Setting As VeltaNoSetting = AssociatedConnectionPortGroup.Class.GetSettingByName("Connection numbering format")
        If Setting Is Nothing Then Return Nothing
        ReturnNumberingFormat = TryCast(Session.GetObjectByHierarchicalPath(Setting.Value), VeltaNoNumberingFormat)
        Return ReturnNumberingFormat
    End Function

    ''' <summary>
    ''' Orders ports by their point's index relative to its top-level graphical element. Ports
    ''' without a point, and later ports sharing an index already taken, are left out.
    ''' </summary>
    Public Shared Function SortConnectionPortsOnPosition(ByVal ConnectionPorts As VeltaNoDictionary) As SortedList(Of String, VeltaNoConnectionPort)
        Dim ReturnList As New SortedList(Of String, VeltaNoConnectionPort)
        For Each ConnectionPort As VeltaNoConnectionPort In ConnectionPorts.List
            If ConnectionPort.LinkedConnectionPoint Is Nothing Then Continue For
            ' Keys are compared as strings, so plain numeric indexes sort as "10" before "9".
            If ReturnList.ContainsKey(ConnectionPort.LinkedConnectionPoint.Index(ConnectionPort.LinkedConnectionPoint.TopLevelParentGraphicalElement)) Then Continue For
            ReturnList.Add(ConnectionPort.LinkedConnectionPoint.Index(ConnectionPort.LinkedConnectionPoint.TopLevelParentGraphicalElement), ConnectionPort)
        Next
        Return ReturnList
    End Function

    ''' <summary>
    ''' Remembers the group before the base delete removes the port's links. If the group ends up
    ''' with no ports, it is deleted too, without confirmation.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        Dim OriginalConnectionpPortGroup As VeltaNoConnectionPortGroup = AssociatedConnectionPortGroup
        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)
        If OriginalConnectionpPortGroup Is Nothing Then Exit Sub
        If OriginalConnectionpPortGroup.GroupedConnectionPorts.Count <> 0 Then Exit Sub
        ' An empty group that still has a root work object and sits under a ground is kept; every
        ' other empty group is deleted.
        If True = (OriginalConnectionpPortGroup.RootWorkObject IsNot Nothing AndAlso TypeOf OriginalConnectionpPortGroup.Parent Is VeltaNoGround) Then
        Else
            OriginalConnectionpPortGroup.DeleteObject(True, False, False, DeleteFromCutOperation)
        End If
    End Sub

    ''' <summary>
    ''' Orders ports by the global graphical position of their navigation objects. Ports that have
    ''' no positioned element are appended afterwards in source order. It returns an empty
    ''' dictionary when the input is empty or its first entry is not a port with a root.
    ''' </summary>
    Public Shared Function GetListOfSortedConnectionPortsByGraphicalPosition(ByVal SourceConnectionPorts As VeltaNoDictionary) As VeltaNoDictionary
        Dim ReturnList As New VeltaNoDictionary
        If SourceConnectionPorts Is Nothing OrElse SourceConnectionPorts.Count = 0 Then Return ReturnList
        Dim RefConnectionPort As VeltaNoConnectionPort = TryCast(SourceConnectionPorts.List.Item(0), VeltaNoConnectionPort)
        If RefConnectionPort Is Nothing Then Return ReturnList
        Dim RootWorkObject As VeltaNoWorkObject = RefConnectionPort.RootWorkObject
        If RootWorkObject Is Nothing Then Return ReturnList

        'ORDONNER LES OBJETS GRAPHIQUES
        Dim GraphicalElementBasedDictionary As New Dictionary(Of VeltaNoGraphicalElement, VeltaNoConnectionPort)
        Dim NavigatedGraphicalElements As New VeltaNoDictionary
        For Each NavigatedConnectionPort As VeltaNoConnectionPort In SourceConnectionPorts.List
            ' The loop variable casts every navigation object to VeltaNoGraphicalElement.
            For Each NavigatedGraphicalElement As VeltaNoGraphicalElement In NavigatedConnectionPort.NavigationObjects.List
                NavigatedGraphicalElements.Add(NavigatedGraphicalElement, "")
                If Not GraphicalElementBasedDictionary.ContainsKey(NavigatedGraphicalElement) Then GraphicalElementBasedDictionary.Add(NavigatedGraphicalElement, NavigatedConnectionPort)
            Next
        Next
        ' The actual position sorting is delegated to the construction-point helper.
        Dim SortedDictionary As VeltaNoDictionary = VeltaNoConstructionPoint.SortConstructionPointsBasedOnGlobalGraphicalPosition(NavigatedGraphicalElements)
        For Each GraphicalElement As VeltaNoGraphicalElement In SortedDictionary.List
            If Not GraphicalElementBasedDictionary.ContainsKey(GraphicalElement) Then Continue For
            ReturnList.Add(GraphicalElementBasedDictionary.Item(GraphicalElement), "")
        Next
        For Each NavigatedConnectionPort As VeltaNoConnectionPort In SourceConnectionPorts.List
            ' Ports already placed by position are skipped; the rest keep their input order at the
            ' end.
            If ReturnList.ContainsKey(NavigatedConnectionPort.ID) Then Continue For
            ReturnList.Add(NavigatedConnectionPort, "")
        Next

        Return ReturnList
    End Function

    ''' <summary>
    ''' With UseExtendedLabel, splice-group, pin and junction ports get their own formats; every
    ''' other case, and any call with UseExtendedLabel False, uses the base label.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabelV2(Optional ByVal DisplayedParent As VeltaNoObject = Nothing, Optional ByVal UseExtendedLabel As Boolean = True, Optional ByVal Separator As String = "-") As String
        Get
            If UseExtendedLabel Then
                Select Case True
                    ' The splice label is built with "-" whatever Separator is passed.
                    Case AssociatedConnectionPortGroup IsNot Nothing AndAlso AssociatedConnectionPortGroup.Type = "Splice junction" : Return DisplayedLabelForSpliceConnectionPort(, , "-")
                    Case ParentConnectorPin IsNot Nothing : Return ParentConnectorPin.DisplayedLabelV2(DisplayedParent, UseExtendedLabel, Separator)
                    Case ParentTerminalJunction IsNot Nothing
                        Select Case True
                            ' When the junction itself is the displayed parent, the strip side
                            ' label stands in for the port, plus " (ID)" for a junction that is
                            ' not flow-through; without a WorkIDProperty the class name is shown.
                            Case ParentTerminalJunction Is DisplayedParent
                                If WorkIDProperty IsNot Nothing Then
                                    Dim TerminalSideLabel As String = GetTerminalSideLabelForPort()
                                    If Not ParentTerminalJunction.FlowThrough Then TerminalSideLabel &= " (" & WorkIDProperty.GetValue(Me, True) & ")"
                                    Return TerminalSideLabel
                                Else
                                    Return [Class].Name
                                End If
                            Case Else
                                Dim PortId As String = ""
                                If Not ParentTerminalJunction.FlowThrough AndAlso WorkIDProperty IsNot Nothing Then PortId = WorkIDProperty.GetValue(Me, True)
                                If PortId.Trim <> "" Then PortId = " (" & PortId & ")"
                                ' Otherwise the junction's own label is used, and a non-blank port
                                ' ID is added for a junction that is not flow-through, e.g. "X1-3"
                                ' and ID "B" give "X1-3 (B)".
                                Return ParentTerminalJunction.DisplayedLabelV2(DisplayedParent, UseExtendedLabel, Separator) & PortId
                        End Select
                End Select
            End If
            Return MyBase.DisplayedLabelV2(DisplayedParent, UseExtendedLabel, Separator)
        End Get
    End Property

    ''' <summary>
    ''' Labels a port in a "Splice junction" group from the group's parent. Any missing piece, or a
    ''' parent of another class, falls back to the base label.
    ''' </summary>
    Private Function DisplayedLabelForSpliceConnectionPort(Optional ByVal DisplayedParent As VeltaNoObject = Nothing, Optional ByVal UseExtendedLabel As Boolean = True, Optional ByVal Separator As String = "-") As String
        Select Case True
            Case AssociatedConnectionPortGroup Is Nothing : Return MyBase.DisplayedLabelV2(DisplayedParent, UseExtendedLabel, Separator)
            Case AssociatedConnectionPortGroup.Type <> "Splice junction" : Return MyBase.DisplayedLabelV2(DisplayedParent, UseExtendedLabel, Separator)
            Case AssociatedConnectionPortGroup.ParentWorkObject Is Nothing : Return MyBase.DisplayedLabelV2(DisplayedParent, UseExtendedLabel, Separator)
            Case AssociatedConnectionPortGroup.ParentWorkObject.Class Is Nothing : Return MyBase.DisplayedLabelV2(DisplayedParent, UseExtendedLabel, Separator)
            Case Else
                Select Case True
                    ' Under a harness boot the group's SpliceIndex is appended: boot "HB1", index
                    ' 2 and "-" give "HB1-2". This test comes first, so a class deriving from both
                    ' names uses this form.
                    Case AssociatedConnectionPortGroup.ParentWorkObject.Class.IsSubClassOf("Harness boot") : Return AssociatedConnectionPortGroup.ParentWorkObject.WorkIDProperty.GetValue(AssociatedConnectionPortGroup.ParentWorkObject, True) & Separator & AssociatedConnectionPortGroup.SpliceIndex
                    ' Under a splice the splice's ID alone is returned.
                    Case AssociatedConnectionPortGroup.ParentWorkObject.Class.IsSubClassOf("Splice") : Return AssociatedConnectionPortGroup.ParentWorkObject.WorkIDProperty.GetValue(AssociatedConnectionPortGroup.ParentWorkObject, True)
                    Case Else : Return MyBase.DisplayedLabelV2(DisplayedParent, UseExtendedLabel, Separator)
                End Select
        End Select
    End Function

    ''' <summary>
    ''' Ports under a splice contribute no first-level label; otherwise the base label is prefixed
    ''' with the connector's label, e.g. "P1 - 3".
    ''' </summary>
    Public Overrides Function GetFirstLevelDisplayedLabel() As String
        If ParentSplice IsNot Nothing Then Return ""
        Dim ReturnLabel As String = MyBase.GetFirstLevelDisplayedLabel()
        If AssociatedConnector IsNot Nothing Then ReturnLabel = AssociatedConnector.DisplayedLabel(False) & " - " & ReturnLabel
        Return ReturnLabel
    End Function

    ''' <summary>
    ''' Returns the object ports are grouped under for display: the strip for junction ports, the
    ''' connector for pin ports, otherwise the direct parent work object.
    ''' </summary>
    Public Function GetGroupingParentWorkObject() As VeltaNoWorkObject
        Select Case True
            Case ParentTerminalJunction IsNot Nothing : Return ParentTerminalJunction.ParentTerminalStrip
            Case ParentConnectorPin IsNot Nothing : Return ParentConnectorPin.ParentConnector
            Case Else : Return ParentWorkObject
        End Select
    End Function

    ''' <summary>
    ''' A port with connected lugs is its own harness parent. Otherwise the nearest ancestor with
    ''' IncludeInHarness is returned, or Nothing when no ancestor qualifies.
    ''' </summary>
    Public Function GetPertinentHarnessParent() As VeltaNoWorkObject
        If ConnectedTerminationLugs.Count > 0 Then Return Me
        Dim CurrentParent As VeltaNoWorkObject = ParentWorkObject
        Dim ReturnedParent As VeltaNoWorkObject = Nothing
        Do
            Select Case True
                Case CurrentParent Is Nothing : Return Nothing
                Case CurrentParent.IncludeInHarness : Return CurrentParent
                Case Else : CurrentParent = CurrentParent.ParentWorkObject
            End Select
        Loop Until CurrentParent Is Nothing
        Return ReturnedParent
    End Function

    ''' <summary>
    ''' Accumulates every element reachable from this port through its harness parent and its wires,
    ''' sharing one dictionary across the recursion. It returns the input unchanged when there is no
    ''' root or the root has no wires at all.
    ''' </summary>
    Public Overrides Function GetInterconnectedElements(Optional ByVal AlreadyListedItems As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If AlreadyListedItems Is Nothing Then AlreadyListedItems = New VeltaNoDictionary

        If RootWorkObject Is Nothing OrElse RootWorkObject.WireListByConnectedPorts.Count = 0 Then Return AlreadyListedItems
        ' The port is listed before any recursion so that paths leading back to it stop at the
        ' ContainsKey check below.
        AlreadyListedItems.Add(Me, "")

        Dim TmpParent As VeltaNoWorkObject = GetPertinentHarnessParent()
        ' The harness parent's own traversal runs first, except when the port is its own harness
        ' parent.
        If TmpParent IsNot Nothing AndAlso TmpParent IsNot Me Then AlreadyListedItems = TmpParent.GetInterconnectedElements(AlreadyListedItems)

        If RootWorkObject.WireListByConnectedPorts.ContainsKey(Me) Then
            For Each LinkedWire As IVeltaNoBasicWire In RootWorkObject.WireListByConnectedPorts.Item(Me).List
                For Each ConnectedConnectionPort As VeltaNoConnectionPort In LinkedWire.ConnectedPorts.List
                    If ConnectedConnectionPort Is Me Then Continue For
                    ' Ports already listed are not entered again, which ends cycles through wires.
                    If AlreadyListedItems.ContainsKey(ConnectedConnectionPort.ID) Then Continue For
                    AlreadyListedItems = ConnectedConnectionPort.GetInterconnectedElements(AlreadyListedItems)
                Next
            Next
        End If

        Return AlreadyListedItems
    End Function

    Private Function AreOtheConnectionPortsListedInDictionary(ByVal ListeItems As VeltaNoDictionary) As Boolean
        If ListeItems Is Nothing Then Return False
        If ListeItems.Count = 0 Then Return False
        For Each TmpWorkObject As VeltaNoWorkObject In ListeItems.List
            If TmpWorkObject Is Me Then Continue For
            If TypeOf TmpWorkObject Is VeltaNoConnectionPort Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Keeps the child-lug list in step with a new child once it has been built; before that the
    ''' next read builds it from scratch anyway.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        If _CashedChildrenTerminationLugs IsNot Nothing Then
            Dim TerminationLug As VeltaNoTerminationLug = TryCast(AddedObject, VeltaNoTerminationLug)
            ' The ID check avoids listing the same lug twice.
            If TerminationLug IsNot Nothing AndAlso Not _CashedChildrenTerminationLugs.ContainsKey(TerminationLug.ID) Then _CashedChildrenTerminationLugs.Add(TerminationLug, "")
        End If
    End Sub

    ''' <summary>
    ''' Mirror of AddObjectToChildrenCashes for a removed child.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        If _CashedChildrenTerminationLugs IsNot Nothing Then
            Dim TerminationLug As VeltaNoTerminationLug = TryCast(RemovedObject, VeltaNoTerminationLug)
            If TerminationLug IsNot Nothing AndAlso _CashedChildrenTerminationLugs.ContainsKey(TerminationLug.ID) Then _CashedChildrenTerminationLugs.Remove(TerminationLug)
        End If
    End Sub

    ''' <summary>
    ''' When pasting, the port's own parent work object is preferred over the primary paste parent.
    ''' </summary>
    Public Overrides Function GetSecondaryPasteParent(ByVal PrimaryPasteParent As VeltaNoObject) As VeltaNoObject
        If ParentWorkObject IsNot Nothing Then Return ParentWorkObject
        Return PrimaryPasteParent
    End Function

    ''' <summary>
    ''' Returns the child and connected lugs that also appear in the given harness dictionary,
    ''' matched by ID.
    ''' </summary>
    Public Function GetConnectedLugsForHarness(ByVal ElementsCurrentlyConnectedToHarness As VeltaNoDictionary) As VeltaNoDictionary
        Dim ReturnDictionary As New VeltaNoDictionary
        For Each TerminationLug As VeltaNoTerminationLug In ChildrenTerminationLugs.List
            If ElementsCurrentlyConnectedToHarness.ContainsKey(TerminationLug.ID) Then ReturnDictionary.Add(TerminationLug, "")
        Next
        For Each TerminationLug As VeltaNoTerminationLug In ConnectedTerminationLugs.List
            If ElementsCurrentlyConnectedToHarness.ContainsKey(TerminationLug.ID) Then ReturnDictionary.Add(TerminationLug, "")
        Next
        Return ReturnDictionary
    End Function

    ''' <summary>
    ''' Finds what represents this port on a harness overview: first a connected lug present there,
    ''' else the nearest ancestor present there, else Nothing.
    ''' </summary>
    Public Function GetPortAncestryRepresentedOnHarnessOverview(ByVal ElementsPresentOnHarnessOverview As VeltaNoDictionary) As VeltaNoWorkObject
        If ElementsPresentOnHarnessOverview Is Nothing Then Return Nothing
        For Each TerminationLug As VeltaNoTerminationLug In ConnectedTerminationLugs.List
            If ElementsPresentOnHarnessOverview.ContainsKey(TerminationLug.ID) Then Return TerminationLug
        Next
        Dim CurrentParent As VeltaNoWorkObject = ParentWorkObject
        Do
            If CurrentParent Is Nothing Then Exit Do
            If ElementsPresentOnHarnessOverview.ContainsKey(CurrentParent.ID) Then Return CurrentParent
            CurrentParent = CurrentParent.ParentWorkObject
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' Collects ports wired together outside lugs. A port is marked processed before any test, so
    ''' ports without wires or with connected lugs are never re-examined and are never listed.
    ''' </summary>
    Public Function GetHarnessWiredSubNet(Optional ByRef ProcessedPorts As VeltaNoDictionary = Nothing, Optional ByVal AlreadyListedPorts As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If ProcessedPorts Is Nothing Then ProcessedPorts = New VeltaNoDictionary
        If AlreadyListedPorts Is Nothing Then AlreadyListedPorts = New VeltaNoDictionary
        If ProcessedPorts.ContainsKey(ID) Then Return AlreadyListedPorts
        ProcessedPorts.Add(Me, "")
        If RootWorkObject Is Nothing Then Return AlreadyListedPorts
        If Not RootWorkObject.WireListByConnectedPorts.ContainsKey(Me) Then Return AlreadyListedPorts
        ' A port with connected lugs ends the sub-net here and is not added.
        If ConnectedTerminationLugs.Count > 0 Then Return AlreadyListedPorts
        AlreadyListedPorts.Add(Me, "")

        Dim HarnessOverviewParent As VeltaNoWorkObject = GetPertinentHarnessParent()
        If HarnessOverviewParent IsNot Nothing Then
            ' Ports represented under the same harness parent are walked with the shared
            ' dictionaries.
            For Each HarnessremovedPort As VeltaNoConnectionPort In HarnessOverviewParent.GetPertinentHarnessRepresentedPorts.List
                AlreadyListedPorts = HarnessremovedPort.GetHarnessWiredSubNet(ProcessedPorts, AlreadyListedPorts)
            Next
        End If

        Dim ProcessHarnessWires As Boolean
        ' Wires from this port are followed only when a harness parent exists.
        If True = (GetPertinentHarnessParent() IsNot Nothing) Then ProcessHarnessWires = True
        If ProcessHarnessWires Then
            For Each RemovedWire As IVeltaNoBasicWire In RootWorkObject.WireListByConnectedPorts.Item(Me).List
                For Each NavigatedPort As VeltaNoConnectionPort In RemovedWire.ConnectedPorts.List
                    If NavigatedPort Is Me Then Continue For
                    AlreadyListedPorts = NavigatedPort.GetHarnessWiredSubNet(ProcessedPorts, AlreadyListedPorts)
                Next
            Next
        End If
        Return AlreadyListedPorts
    End Function

    ''' <summary>
    ''' Collects harness-owned connection points overlapping the points of graphical lugs attached
    ''' to this port's lugs. The base is called only when the resulting dictionary is empty, so a
    ''' non-empty dictionary passed in suppresses it.
    ''' </summary>
    Public Overrides Function CorrespondingHarnessConnectionPoints(Optional ByVal AlreadyListedConnectionPoints As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If AlreadyListedConnectionPoints Is Nothing Then AlreadyListedConnectionPoints = New VeltaNoDictionary
        For Each TerminationLug As VeltaNoTerminationLug In ConnectedTerminationLugs.List
            For Each LinkedWorkBlock As VeltaNoWorkBlock In TerminationLug.LinkedWorkBlocks.List
                ' Only work blocks that are graphical lugs supply connection points.
                Dim TmpLug As VeltaNoGraphicalLug = TryCast(LinkedWorkBlock, VeltaNoGraphicalLug)
                If TmpLug IsNot Nothing Then
                    For Each TmpConnectionPoint As VeltaNoConnectionPoint In TmpLug.ConnectionPoints.List
                        For Each CorrespondingHarnessConnectionPoint As VeltaNoConnectionPoint In TmpConnectionPoint.GetOverlappingConnectionPoints.List
                            If CorrespondingHarnessConnectionPoint Is Me Then Continue For
                            If CorrespondingHarnessConnectionPoint.ParentConnectionObject Is Nothing Then Continue For
                            ' Points whose parent connection object is missing or is not a harness
                            ' are skipped.
                            If Not CorrespondingHarnessConnectionPoint.ParentConnectionObject.IsHarness Then Continue For
                            AlreadyListedConnectionPoints.Add(CorrespondingHarnessConnectionPoint, "")
                        Next
                    Next
                End If
            Next
        Next
        If AlreadyListedConnectionPoints.Count = 0 Then AlreadyListedConnectionPoints = MyBase.CorrespondingHarnessConnectionPoints(AlreadyListedConnectionPoints)
        Return AlreadyListedConnectionPoints
    End Function

#Region "Projection"
    ''' <summary>
    ''' Runs the two connector-assignment commands inside a session user-function call, and runs the
    ''' command and closes the call only when initialisation succeeds. Other commands go to the
    ''' base, which receives its default MultiItems.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.GetElementaryFunctionCall
            Case cstAssignToConnector
                If Session.InitialiseUserFunctionCall(cstAssignToConnector) Then
                    AssignToConnector()
                    Session.CloseUserFunctionCall(cstAssignToConnector)
                End If
            Case cstRemoveFromConnector
                If Session.InitialiseUserFunctionCall(cstRemoveFromConnector) Then
                    RemoveFromConnector()
                    Session.CloseUserFunctionCall(cstRemoveFromConnector)
                End If
            Case Else : MyBase.ExecuteFunctionCall(RibbonItem)
        End Select
    End Sub

    ''' <summary>
    ''' Lets the user pick a connector in an explorer rooted at the parent, filtered by its
    ''' "Connectors" query when the parent defines one. It then assigns that connector to every
    ''' selected port that shares this port's Parent.
    ''' </summary>
    Private Sub AssignToConnector()
        If ParentWorkObject Is Nothing Then Exit Sub
        If Session.ActiveUI Is Nothing Then Exit Sub
        If Session.ActiveUI.SelectedVeltaNoUIItems.Count = 0 Then Exit Sub
        Dim ConnectorExplorerQuery As VeltaNoExplorerQuery = Nothing
        If ParentWorkObject.ExplorerQueries(Nothing).ContainsKey("Connectors") Then ConnectorExplorerQuery = ParentWorkObject.ExplorerQueries(Nothing).Item("Connectors")
        Dim SelectedElements As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(ParentWorkObject, VeltaNoInterfaces.VeltaNoViewSetups.UseCurrentViewSetup, VeltaNoInterfaces.TreeViewSetups.DisplayAllObjects, , ConnectorExplorerQuery, True, , False, False, False)
        If SelectedElements Is Nothing OrElse SelectedElements.Count = 0 Then Exit Sub
        ' Only the first picked element is used, and it must be a connector.
        Dim TargetConnector As VeltaNoConnector = TryCast(SelectedElements.Item(0), VeltaNoConnector)
        If TargetConnector Is Nothing Then Exit Sub
        For Each SelectedUIItem As VeltaNoInterfaces.IVeltaNoUIItem In Session.ActiveUI.SelectedVeltaNoUIItems.InnerList
            Dim SelectedConnectionport As VeltaNoConnectionPort = TryCast(SelectedUIItem.SourceVeltaNoObject, VeltaNoConnectionPort)
            If SelectedConnectionport Is Nothing Then Continue For
            ' Selected ports under a different parent are left unchanged.
            If SelectedConnectionport.Parent IsNot Parent Then Continue For
            SelectedConnectionport.AssociatedConnector = TargetConnector
        Next
    End Sub

    ''' <summary>
    ''' Clears the connector of every selected port that shares this port's Parent; the setter with
    ''' Nothing removes all of each port's connector links.
    ''' </summary>
    Private Sub RemoveFromConnector()
        If ParentWorkObject Is Nothing Then Exit Sub
        If Session.ActiveUI Is Nothing Then Exit Sub
        If Session.ActiveUI.SelectedVeltaNoUIItems.Count = 0 Then Exit Sub
        For Each SelectedUIItem As VeltaNoInterfaces.IVeltaNoUIItem In Session.ActiveUI.SelectedVeltaNoUIItems.InnerList
            Dim SelectedConnectionport As VeltaNoConnectionPort = TryCast(SelectedUIItem.SourceVeltaNoObject, VeltaNoConnectionPort)
            If SelectedConnectionport Is Nothing Then Continue For
            If SelectedConnectionport.Parent IsNot Parent Then Continue For
            SelectedConnectionport.AssociatedConnector = Nothing
        Next
    End Sub
#End Region

End Class
