' Models one level (junction) of a terminal in a terminal strip. It owns two side connection ports
' and one bridge port, and works out which schematic ports each side is wired to. Results come
' from stored ConnectedSideA/ConnectedSideB ID lists, checked against candidates from
' PotentialPortsToConnect, which in turn depend on bridge families cached by the parent strip
' through GetBridgeFamily. Most values are lazily cached in instance fields or in a shared
' per-junction connected-to cache. ResetCashedValues, the child-cache hooks and the value-changed
' handler must clear them whenever ports, links or stored sides change. UI commands (wire, unwire,
' bridge, flip, clear) write the stored strings and then notify the parent strip so dependent
' views recompute.
Imports ElviNo.VeltaNoTerminalStrip

Partial Public Class VeltaNoTerminalJunction
    Inherits VeltaNoConnectionPortGroup

#Region "Private member variables"
    ''' <summary>
    ''' Shared across all junctions and keyed by junction instance. It holds the per-side list and
    ''' string results of GetConnectedTo. Entries are created on demand by
    ''' GetOrCreateCashedConnectedToForJunction and are cleared, not removed, by ResetCashedValues,
    ''' so a junction's key stays in the dictionary once added.
    ''' </summary>
    Private Shared _CashedJunctionsConnectedTo As New Dictionary(Of VeltaNoTerminalJunction, VeltaNoConnectedToCash)

    ''' <summary>
    ''' Process-wide flag exposed through StackingOperationInProcess; this class only stores and
    ''' returns it.
    ''' </summary>
    Private Shared _StackingOperationInProcess As Boolean = False

    ''' <summary>
    ''' Lazily filled port caches; when Nothing, the properties below fall back to the first, second
    ''' and third connection-port children.
    ''' </summary>
    Protected _CashedConnectionPort1 As VeltaNoConnectionPort = Nothing
    Protected _CashedConnectionPort2 As VeltaNoConnectionPort = Nothing
    Protected _CashedBridgeConnectionPort As VeltaNoConnectionPort = Nothing
    ''' <summary>
    ''' Unfiltered set of junctions reached through the bridge port's ConnectedTo links; cleared by
    ''' ResetCashedValues, ResetCachedLinksAndObjects and ResetBridgedWith.
    ''' </summary>
    Protected _CashedBridgedWith As VeltaNoDictionary = Nothing
    Protected _CashedEquipotential As VeltaNoEquipotential = Nothing
    ''' <summary>
    ''' Each property-backed value keeps its definition and its value in a pair; a Nothing
    ''' definition is the signal that the value must be read again.
    ''' </summary>
    Protected _CashedNamePropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Protected _CashedName As String = ""
    Protected _CashedConnectedSideAPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Protected _CashedConnectedSideA As String = ""
    Protected _CashedConnectedSideBPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Protected _CashedConnectedSideB As String = ""
    Protected _CashedLabel As String = ""
    Protected _CashedLabelPropertyDefinition As VeltaNoPropertyDefinition = Nothing
#End Region


#Region "New"
    ''' <summary>
    ''' Creates an uninitialised junction without ports; the flag is handed straight to the base
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' The seventh and eighth base arguments are fixed to True and Nothing instead of forwarding
    ''' FromDerivedClass and ReferenceWorkBlock. The ChildAdded event is raised here instead, after
    ''' the ports are built, and only when the call did not come from a derived class. Listeners
    ''' therefore see a junction whose three ports already exist.
    ''' </summary>
    Public Sub New(ByVal ParentWorkObject As VeltaNoWorkObject,
                   Optional ByVal ClassName As String = "Terminal junction",
                   Optional ByVal Type As String = "Junction",
                   Optional ByVal FlowThrough As Boolean = True,
                   Optional ByVal IsSystem As Boolean = False,
                   Optional ByVal [ReadOnly] As Boolean = False,
                   Optional ByVal FromDerivedClass As Boolean = False,
                   Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing)


        MyBase.New(ParentWorkObject, ClassName, Type, FlowThrough, IsSystem, [ReadOnly], True, Nothing)
        ' If the base constructor failed, no ports are built and no event is raised.
        If CreationError Then Exit Sub
        InitialiseJunctionCreation(ReferenceWorkBlock)

        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    ''' <summary>
    ''' Port creation order matters. The position-based fallbacks in ConnectionPort1,
    ''' ConnectionPort2 and BridgeConnectionPort assume the two side ports come before the bridge
    ''' port among the children. Overrides must keep that order or also fill the three cached
    ''' fields.
    ''' </summary>
    Protected Overridable Sub InitialiseJunctionCreation(ReferenceWorkBlock As VeltaNoWorkBlock)
        'Create connection ports and link with grouped in group
        _CashedConnectionPort1 = New VeltaNoConnectionPort(Me, "Connection port", Nothing, False, False, False)
        _CashedConnectionPort2 = New VeltaNoConnectionPort(Me, "Connection port", Nothing, False, False, False)
        _CashedBridgeConnectionPort = New VeltaNoBridgeConnectionPort(Me, "Bridge Connection Port", Nothing, False, False, False)
        ' Gives the bridge port a fixed work ID so it can be told apart from the two side ports,
        ' which keep their default IDs.
        _CashedBridgeConnectionPort.WorkIDProperty.SetValue(_CashedBridgeConnectionPort, "Bridge port", True)

        ' The properties return the fields just assigned above, so these links join the new ports
        ' to this junction with the "GroupedIn" relation.
        Dim LinkWithConnectionPort1 As VeltaNoRelationalLink = ConnectionPort1.LinkWith(Me, "GroupedIn")
        Dim LinkWithConnectionPort2 As VeltaNoRelationalLink = ConnectionPort2.LinkWith(Me, "GroupedIn")
        Dim LinkWithBridgeConnectionPort As VeltaNoRelationalLink = BridgeConnectionPort.LinkWith(Me, "GroupedIn")
    End Sub

    ''' <summary>
    ''' Only a direct parent of terminal type counts; a junction parented elsewhere (for example
    ''' directly under a location) returns Nothing.
    ''' </summary>
    Public ReadOnly Property ParentTerminal() As VeltaNoTerminal
        Get
            Return TryCast(Parent, VeltaNoTerminal)
        End Get
    End Property

    ''' <summary>
    ''' Walks up the parent chain and returns the nearest ancestor that is a terminal strip, so it
    ''' works whether the junction sits under a terminal or directly under the strip; it returns
    ''' Nothing at the root.
    ''' </summary>
    Public Overrides ReadOnly Property ParentTerminalStrip() As VeltaNoTerminalStrip
        Get
            Dim ParentObject As VeltaNoObject = Parent
            If ParentObject Is Nothing Then Return Nothing

            Do
                Dim ObjectAsTerminalGroup As VeltaNoTerminalStrip = TryCast(ParentObject, VeltaNoTerminalStrip)
                If Not ObjectAsTerminalGroup Is Nothing Then Return ObjectAsTerminalGroup
                If Not (ParentObject.Parent Is Nothing) Then
                    ParentObject = ParentObject.Parent
                Else
                    Exit Do
                End If
            Loop

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Same upward walk as ParentTerminalStrip but searching for a location; this value is what
    ''' LocatedIn returns.
    ''' </summary>
    Public ReadOnly Property ParentLocation() As VeltaNoLocation
        Get
            Dim ParentObject As VeltaNoObject = Parent

            Do
                Dim ObjectAsLocation As VeltaNoLocation = TryCast(ParentObject, VeltaNoLocation)
                If Not ObjectAsLocation Is Nothing Then Return ObjectAsLocation
                If Not ParentObject.Parent Is Nothing Then
                    ParentObject = ParentObject.Parent
                Else
                    Exit Do
                End If
            Loop

            Return Nothing
        End Get
    End Property

#End Region

    '''<summary>
    ''' Returns the displayed label of the terminal.  It is preceded by terminal strip displayed label if the status of UseExtendedLabel is 'True'.<br></br>
    ''' Status (ReadOnly)
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            ' The strip's renumbering setting decides the source. With it, the junction's own work
            ' ID is shown; otherwise the computed JunctionIndex such as "5 (T)" is shown. With
            ' UseExtendedLabel the strip label is prefixed, giving "X1 - 5 (T)". Any exception,
            ' including reading the strip label when there is no strip, yields an empty string.
            Try
                Dim TerminalJunctionNumber As String = ""
                If Not ParentTerminalStrip Is Nothing AndAlso ParentTerminalStrip.CanRenumberTerminals AndAlso Not Me.WorkIDProperty Is Nothing Then
                    TerminalJunctionNumber = WorkIDProperty.GetValue(Me, True)
                Else
                    TerminalJunctionNumber = JunctionIndex
                End If

                If UseExtendedLabel Then
                    TerminalJunctionNumber = ParentTerminalStrip.DisplayedLabel & " - " & TerminalJunctionNumber
                End If
                Return (TerminalJunctionNumber)
            Catch ex As Exception
                Return ("")
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the first connection-port child when the cache is empty. The order comes from
    ''' GroupedConnectionPorts, which follows the Children order.
    ''' </summary>
    Public ReadOnly Property ConnectionPort1() As VeltaNoConnectionPort
        Get
            If _CashedConnectionPort1 Is Nothing Then
                For Each ConnectionPort As VeltaNoConnectionPort In GroupedConnectionPorts.List
                    _CashedConnectionPort1 = ConnectionPort
                    Exit For
                Next
            End If
            Return _CashedConnectionPort1
        End Get
    End Property
    ''' <summary>
    ''' Counts connection-port children and caches the second one. It stays Nothing when fewer than
    ''' two exist.
    ''' </summary>
    Public ReadOnly Property ConnectionPort2() As VeltaNoConnectionPort
        Get
            If _CashedConnectionPort2 Is Nothing Then
                Dim ObjectIndex As Integer = 0
                For Each ConnectionPort As VeltaNoConnectionPort In GroupedConnectionPorts.List
                    ObjectIndex += 1
                    If ObjectIndex = 2 Then
                        _CashedConnectionPort2 = ConnectionPort
                        Exit For
                    End If
                Next
            End If
            Return _CashedConnectionPort2
        End Get
    End Property

    ''' <summary>
    ''' Takes the third connection-port child, matching the creation order in
    ''' InitialiseJunctionCreation.
    ''' </summary>
    Public ReadOnly Property BridgeConnectionPort() As VeltaNoConnectionPort
        Get
            If _CashedBridgeConnectionPort Is Nothing Then
                Dim ObjectIndex As Integer = 0
                For Each ConnectionPort As VeltaNoConnectionPort In GroupedConnectionPorts.List
                    ObjectIndex += 1
                    If ObjectIndex = 3 Then
                        _CashedBridgeConnectionPort = ConnectionPort
                        Exit For
                    End If
                Next
            End If
            Return _CashedBridgeConnectionPort
        End Get
    End Property

    ''' <summary>
    ''' The cache always holds the unfiltered set, whatever the argument of the first call. With
    ''' IncludeHiddenJunctions False, a fresh filtered dictionary is built on every call, keeping
    ''' only bridged junctions that have a parent terminal. Each linked bridge port is mapped back
    ''' to its owning junction through AssociatedConnectionPortGroup.
    ''' </summary>
    Public ReadOnly Property BridgedWith(Optional ByVal IncludeHiddenJunctions As Boolean = True) As VeltaNoDictionary
        Get
            If _CashedBridgedWith Is Nothing Then
                _CashedBridgedWith = New VeltaNoDictionary
                ' A junction without a bridge port caches an empty set, so IsBridged then reports
                ' False until the cache is reset.
                If BridgeConnectionPort Is Nothing Then
                    Return _CashedBridgedWith
                End If
                For Each BridgedConnectionPort As VeltaNoBridgeConnectionPort In BridgeConnectionPort.GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.NONE, "ConnectedTo")
                    _CashedBridgedWith.Add(BridgedConnectionPort.AssociatedConnectionPortGroup)
                Next
            End If

            If Not IncludeHiddenJunctions Then
                Dim FilteredResult As New VeltaNoDictionary
                For Each BridgedJunction As VeltaNoTerminalJunction In _CashedBridgedWith.List
                    If Not BridgedJunction.ParentTerminal Is Nothing Then
                        FilteredResult.Add(BridgedJunction)
                    End If
                Next
                Return FilteredResult
            End If

            Return _CashedBridgedWith
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt from Children whenever the cache is cleared. Adding or removing a child clears it,
    ''' together with the three port caches that depend on its ordering.
    ''' </summary>
    Public Overrides ReadOnly Property GroupedConnectionPorts() As VeltaNoDictionary
        Get
            If _CashedGroupedConnectionPorts Is Nothing Then
                _CashedGroupedConnectionPorts = New VeltaNoDictionary
                For Each ChildObject As VeltaNoObject In Children.List
                    Dim ChildAsConnectionPort As VeltaNoConnectionPort = TryCast(ChildObject, VeltaNoConnectionPort)
                    If Not ChildAsConnectionPort Is Nothing Then
                        _CashedGroupedConnectionPorts.Add(ChildAsConnectionPort)
                    End If
                Next
            End If
            Return _CashedGroupedConnectionPorts
        End Get
    End Property

    ''' <summary>
    ''' Builds the human-readable position, for example "5", "5 (T)", "5 (M)", "5 (B')". Without a
    ''' terminal it is empty. A root-level terminal gives the 1-based position among its junctions.
    ''' A terminal outside any strip gives the 1-based position among the location's unassigned
    ''' junctions, in parentheses, such as "(3)".
    ''' </summary>
    Public ReadOnly Property JunctionIndex() As String
        Get
            If _CashedJunctionIndex Is Nothing Then
                _CashedJunctionIndex = ""
                'Complete number
                Select Case True
                    Case ParentTerminal Is Nothing
                        _CashedJunctionIndex = ""
                    Case ParentTerminal.IsRootObject
                        _CashedJunctionIndex = (ParentTerminal.Junctions.List.IndexOf(Me) + 1).ToString
                    Case ParentTerminalStrip Is Nothing
                        _CashedJunctionIndex = "(" & (ParentLocation.UnassignedJunctions.List.IndexOf(Me) + 1).ToString & ")"
                    Case Else
                        ' TerminalIndex is zero-based, so a terminal at index 4 is shown as "5".
                        Dim TerminalNumber As String = (ParentTerminal.TerminalIndex + 1).ToString
                        Select Case ParentTerminal.Junctions.Count
                            Case 1
                                _CashedJunctionIndex = TerminalNumber
                            Case 2
                                ' With exactly two levels, the first is top and the second bottom,
                                ' giving "5 (T)" and "5 (B)".
                                Select Case ParentTerminal.Junctions.List.IndexOf(Me)
                                    Case 0
                                        _CashedJunctionIndex = " (T)"
                                    Case Else
                                        _CashedJunctionIndex = " (B)"
                                End Select
                                _CashedJunctionIndex = TerminalNumber & _CashedJunctionIndex
                            Case Else
                                Dim LocalIndex As Integer = ParentTerminal.Junctions.List.IndexOf(Me)
                                Select Case LocalIndex
                                    Case 0
                                        _CashedJunctionIndex = " (T)"
                                    Case 1
                                        _CashedJunctionIndex = " (M)"
                                    ' From the third level on, each extra level adds a prime.
                                    ' Index 2 gives " (B)", index 3 gives " (B')" because the loop
                                    ' runs once from 2 to 2, and index 4 gives " (B'')".
                                    Case Else
                                        _CashedJunctionIndex = "B"
                                        If LocalIndex > 2 Then
                                            For Index As Integer = 2 To (LocalIndex - 1)
                                                _CashedJunctionIndex &= "'"
                                            Next
                                        End If
                                        _CashedJunctionIndex = " (" & _CashedJunctionIndex & ")"
                                End Select
                                _CashedJunctionIndex = TerminalNumber & _CashedJunctionIndex
                        End Select
                End Select
            End If
            Return _CashedJunctionIndex
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the first linked object that is an equipotential and caches it. The
    ''' setter only creates a link on flow-through junctions, so setting it on a non-flow-through
    ''' junction does nothing.
    ''' </summary>
    Public Property LinkedEquipotential() As VeltaNoEquipotential
        Get
            If _CashedEquipotential Is Nothing Then
                For Each ObjectLocal As VeltaNoObject In GetLinkedObjects()
                    _CashedEquipotential = TryCast(ObjectLocal, VeltaNoEquipotential)
                    If Not _CashedEquipotential Is Nothing Then Exit For
                Next
            End If
            Return _CashedEquipotential
        End Get
        Set(ByVal Value As VeltaNoEquipotential)
            If FlowThrough Then
                LinkWith(Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The argument is ignored; the junction is always reported as located in its nearest ancestor
    ''' location.
    ''' </summary>
    Public Overrides ReadOnly Property LocatedIn(Optional ByVal IncludeItSelf As Boolean = False) As VeltaNoLocation
        Get
            Return ParentLocation
        End Get
    End Property

    ''' <summary>
    ''' Getter and setter go through the class property definition named "Name". The setter clears
    ''' the cached definition so the next get re-reads the stored value instead of returning the
    ''' stale _CashedName.
    ''' </summary>
    Public Property Name() As String
        Get
            If _CashedNamePropertyDefinition Is Nothing Then
                _CashedNamePropertyDefinition = [Class]("Name")
                _CashedName = _CashedNamePropertyDefinition.GetValue(Me)
            End If
            Return _CashedName
        End Get
        Set(ByVal Value As String)
            _CashedNamePropertyDefinition = [Class]("Name")
            _CashedNamePropertyDefinition.SetValue(Me, Value)
            _CashedNamePropertyDefinition = Nothing
        End Set
    End Property

    '''<summary>
    ''' Gets or sets the connection string for side A of the terminal.  The value of this property has a direct impact on the terminal internal connectivity.  It can also be used when connectivity from filed to PLCs is compiled either to automatically propagate signals.
    ''' </summary>
    Public Property ConnectedSideA() As String
        Get
            ' First read after a reset fetches the definition and the stored comma-separated port
            ' ID list (or the not-connected flag) in one step.
            If _CashedConnectedSideAPropertyDefinition Is Nothing Then
                _CashedConnectedSideAPropertyDefinition = [Class]("ConnectedSideA")
                _CashedConnectedSideA = _CashedConnectedSideAPropertyDefinition.GetValue(Me)
            End If
            Return _CashedConnectedSideA
        End Get
        Set(ByVal Value As String)
            ' Clearing the definition forces the next get to re-read the value just written.
            _CashedConnectedSideAPropertyDefinition = [Class]("ConnectedSideA")
            _CashedConnectedSideAPropertyDefinition.SetValue(Me, Value)
            _CashedConnectedSideAPropertyDefinition = Nothing
        End Set
    End Property
    '''<summary>
    ''' Gets or sets the connection string for side B of the terminal.  The value of this property has a direct impact on the terminal internal connectivity.  It can also be used when connectivity from filed to PLCs is compiled either to automatically propagate signals.
    ''' </summary>
    Public Property ConnectedSideB() As String
        Get
            ' Mirror of ConnectedSideA for side B, with the same cache-refresh rule.
            If _CashedConnectedSideBPropertyDefinition Is Nothing Then
                _CashedConnectedSideBPropertyDefinition = [Class]("ConnectedSideB")
                _CashedConnectedSideB = _CashedConnectedSideBPropertyDefinition.GetValue(Me)
            End If
            Return _CashedConnectedSideB
        End Get
        Set(ByVal Value As String)
            _CashedConnectedSideBPropertyDefinition = [Class]("ConnectedSideB")
            _CashedConnectedSideBPropertyDefinition.SetValue(Me, Value)
            _CashedConnectedSideBPropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Only graphical representations are collected: linked graphical terminal junctions that are
    ''' not distribution-block junctions, plus graphical lugs linked to the termination lugs of this
    ''' junction's ports. A junction outside any strip caches an empty set. Any failure while
    ''' walking caches an empty set too, and that result is kept until the cache is reset.
    ''' </summary>
    Public Overrides ReadOnly Property NavigationObjects() As VeltaNoDictionary
        Get
            If _CashedNavigationObjects Is Nothing Then
                _CashedNavigationObjects = New VeltaNoDictionary
                'Select only direct accessible elements(Grapical symbols)
                Try
                    If ParentTerminalStrip Is Nothing Then Return _CashedNavigationObjects
                    If _CashedNavigationObjects.Count = 0 Then
                        'Include connected work blocks
                        For Each LinkedWorkBlock As VeltaNoWorkBlock In LinkedWorkBlocks.List
                            Dim LinkedWorkBlockAsGraphicalJunction As VeltaNoGraphicalTerminalJunction = TryCast(LinkedWorkBlock, VeltaNoGraphicalTerminalJunction)
                            If Not LinkedWorkBlockAsGraphicalJunction Is Nothing AndAlso Not LinkedWorkBlockAsGraphicalJunction.DistributionBlockJunction Then _CashedNavigationObjects.Add(LinkedWorkBlock)
                        Next


                        'Include linked to terminations
                        For Each ConnectionPort As VeltaNoConnectionPort In ConnectionPorts.List
                            For Each Lug As VeltaNoTerminationLug In ConnectionPort.ConnectedTerminationLugs.List
                                For Each SimplifiedLugWorkBlock As VeltaNoWorkBlock In Lug.LinkedWorkBlocks.List
                                    Dim SimplifiedLug As VeltaNoGraphicalLug = TryCast(SimplifiedLugWorkBlock, VeltaNoGraphicalLug)
                                    If Not SimplifiedLug Is Nothing Then
                                        _CashedNavigationObjects.Add(SimplifiedLug)
                                    End If
                                Next
                            Next
                        Next
                    End If
                Catch ex As Exception
                    _CashedNavigationObjects = New VeltaNoDictionary
                End Try
            End If
            Return _CashedNavigationObjects
        End Get
    End Property

    ''' <summary>
    ''' A missing "Label" definition or a read failure leaves the cached label empty. Because the
    ''' definition is assigned before GetValue runs, a read failure is not retried until a reset
    ''' clears the definition.
    ''' </summary>
    Public Property Label() As String
        Get
            If _CashedLabelPropertyDefinition Is Nothing Then
                Try
                    _CashedLabelPropertyDefinition = [Class]("Label")
                    _CashedLabel = _CashedLabelPropertyDefinition.GetValue(Me)
                Catch ex As Exception
                    _CashedLabel = ""
                End Try

            End If
            Return _CashedLabel
        End Get
        Set(ByVal value As String)
            _CashedLabelPropertyDefinition = [Class]("Label")
            _CashedLabelPropertyDefinition.SetValue(Me, value)
            _CashedLabelPropertyDefinition = Nothing
        End Set
    End Property


    ''' <summary>
    ''' IsBridged(False) ignores bridged junctions that have no parent terminal; the default counts
    ''' them.
    ''' </summary>
    Public ReadOnly Property IsBridged(Optional ByVal IncludeHiddenJunctions As Boolean = True) As Boolean
        Get
            If BridgedWith(IncludeHiddenJunctions).Count > 0 Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' True as soon as any linked graphical terminal junction carries the distribution-block flag;
    ''' evaluated fresh on each call.
    ''' </summary>
    Public ReadOnly Property IsDistributionBlockJunction() As Boolean
        Get
            For Each ParentWorkBlock As VeltaNoWorkBlock In LinkedWorkBlocks.List
                Dim ParentWorkBlockAsGraphicalJunction As VeltaNoGraphicalTerminalJunction = TryCast(ParentWorkBlock, VeltaNoGraphicalTerminalJunction)
                If Not ParentWorkBlockAsGraphicalJunction Is Nothing Then
                    If ParentWorkBlockAsGraphicalJunction.DistributionBlockJunction Then Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Exposes the shared dictionary so other code can inspect or clear the connected-to results of
    ''' any junction.
    ''' </summary>
    Public Shared ReadOnly Property CashedJunctionsConnectedTo() As Dictionary(Of VeltaNoTerminalJunction, VeltaNoConnectedToCash)
        Get
            Return _CashedJunctionsConnectedTo
        End Get
    End Property

    Public Shared Property StackingOperationInProcess() As Boolean
        Get
            Return _StackingOperationInProcess
        End Get
        Set(ByVal value As Boolean)
            _StackingOperationInProcess = value
        End Set
    End Property


#Region "Object"
    ''' <summary>
    ''' When the base reset returns False, this junction's caches are left untouched and False is
    ''' propagated. Otherwise every derived value, including the shared connected-to entry, is
    ''' cleared, so the next access recomputes from links and stored properties.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _CashedConnectionPort1 = Nothing
        _CashedConnectionPort2 = Nothing
        _CashedBridgeConnectionPort = Nothing
        _CashedBridgedWith = Nothing
        _CashedGroupedConnectionPorts = Nothing
        _CashedJunctionIndex = Nothing
        _CashedEquipotential = Nothing
        _CashedNamePropertyDefinition = Nothing
        _CashedConnectedSideAPropertyDefinition = Nothing
        _CashedConnectedSideBPropertyDefinition = Nothing
        If CashedJunctionsConnectedTo.ContainsKey(Me) Then CashedJunctionsConnectedTo(Me).Clear()
        _CashedNavigationObjects = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Adding a child can shift the port ordering and the junction numbering, so the port-derived
    ''' caches are dropped along with the base caches.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        _CashedConnectionPort1 = Nothing
        _CashedConnectionPort2 = Nothing
        _CashedBridgeConnectionPort = Nothing
        _CashedGroupedConnectionPorts = Nothing
        _CashedJunctionIndex = Nothing
        _CashedEquipotential = Nothing
    End Sub

    ''' <summary>
    ''' Same invalidation as on add, for the same ordering reason.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        _CashedConnectionPort1 = Nothing
        _CashedConnectionPort2 = Nothing
        _CashedBridgeConnectionPort = Nothing
        _CashedGroupedConnectionPorts = Nothing
        _CashedJunctionIndex = Nothing
        _CashedEquipotential = Nothing
    End Sub

    ''' <summary>
    ''' After a link change the bridge partners and equipotential may differ. Linked graphical
    ''' terminal junctions are also fully reset, with AlreadyResetObjects passed through to share
    ''' the caller's record of reset objects.
    ''' </summary>
    Public Overrides Function ResetCachedLinksAndObjects(Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCachedLinksAndObjects(AlreadyResetObjects) Then Return False
        _CashedBridgedWith = Nothing
        _CashedEquipotential = Nothing
        'Reset cashed links to distribution blocks
        For Each CurrentLink As VeltaNoRelationalLink In _RelationalLinks.List
            Dim LinkedObject As VeltaNoGraphicalTerminalJunction = TryCast(CurrentLink.GetLinkedObject(Me), VeltaNoGraphicalTerminalJunction)
            If Not LinkedObject Is Nothing Then LinkedObject.ResetCashedValues(True, AlreadyResetObjects)
        Next
        Return True
    End Function
#End Region

#Region "Query"
    ''' <summary>
    ''' Query names are matched in upper case; the ".ToUpper" literals keep the readable name in
    ''' source, so "GetSideAPort".ToUpper matches "GETSIDEAPORT". List results go to ResultList and
    ''' text results to QueryResult(True). Unknown names go to the base class.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Select Case BaseQuery
            Case "GETPORTS"
                QueryResult.ResultList = GetPorts()

            Case "GetSideAPort".ToUpper
                QueryResult.ResultList = GetSideAPort()

            Case "GetSideBPort".ToUpper
                QueryResult.ResultList = GetSideBPort()

            Case "BRIDGEDWITH", "GetBridgedWith".ToUpper
                QueryResult.ResultList = GetBridgedWith()

            Case "JUNCTIONINDEX", "GetJunctionIndex".ToUpper
                QueryResult(True) = GetJunctionIndex()

                '************************Connectivity related information**************

            Case "GETAVAILABLESIDEA"
                ' QueryResult(True) is passed to the ByRef ResultString parameter so the formatted
                ' available-port text can come back alongside the list. FilterOutWired is False
                ' here, so ports already wired from other levels are still offered.
                QueryResult.ResultList = GetAvailableConnectedTo(Sides.A, QueryResult(True), , False)

            Case "GETAVAILABLESIDEB"
                QueryResult.ResultList = GetAvailableConnectedTo(Sides.B, QueryResult(True), , False)

            Case "GETSIDEACONNECTEDTO"
                ' Same pattern for actual connections; the caller's separator joins multiple port
                ' IDs in the text result.
                QueryResult.ResultList = GetConnectedTo(Sides.A, QueryResult(True), QueryParameters.Separator)

            Case "GETSIDEBCONNECTEDTO"
                QueryResult.ResultList = GetConnectedTo(Sides.B, QueryResult(True), QueryParameters.Separator)


            Case "GETTERMINALSTRIP"
                QueryResult.ResultList = GetTerminalStrip()

            Case "GETEQUIPOTENTIAL", "GETNET", "GETNETS"
                QueryResult.ResultList = GetNets()

            Case "GetConnectedNetForSideA".ToUpper
                QueryResult.ResultList = GetNetForSide(Sides.A)

            Case "GetConnectedNetForSideB".ToUpper
                QueryResult.ResultList = GetNetForSide(Sides.B)

            Case "GetConnectedWireTextValues".ToUpper
                QueryResult(True) = GetConnectedWireTextValues(QueryParameters.Separator)

            Case "GetWorkBlocks".ToUpper
                QueryResult.ResultList = GetGraphicalRepresentations()

            Case "GetLabelForSideA".ToUpper
                QueryResult(True) = GetLabelForSide(Sides.A, QueryParameters.Separator)

            Case "GetLabelForSideB".ToUpper
                QueryResult(True) = GetLabelForSide(Sides.B, QueryParameters.Separator)

            Case "GetParentTerminalStrip".ToUpper
                QueryResult.ResultList = GetParentTerminalStrip()

            Case "GetSideAConnectedWires".ToUpper
                QueryResult.ResultList = GetConnectedWiresForSide(Sides.A)

            Case "GetSideBConnectedWires".ToUpper
                QueryResult.ResultList = GetConnectedWiresForSide(Sides.B)

            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select

        Return QueryResult
    End Function

    '''<summary>
    ''' Method returning an expression list containing the list of wires connected to the junction side.
    ''' </summary>
    Private Function GetConnectedWiresForSide(ByVal Side As VeltaNoTerminalStrip.Sides) As List(Of VeltaNoObject)
        ' Starts from the ports GetConnectedTo reports for the side, then walks the connections at
        ' each port's linked connection point. A wire is kept when its source or destination port
        ' belongs to a junction on this same strip. A single-wire net branch is kept when any of
        ' its raw ports does. Any exception returns an empty list.
        Dim Objects As New List(Of VeltaNoObject)
        Try
            For Each CurrentPort As VeltaNoConnectionPort In GetConnectedTo(Side, "")
                If Not CurrentPort.LinkedConnectionPoint Is Nothing Then
                    For Each CurrentConnection As VeltaNoConnection In CurrentPort.LinkedConnectionPoint.GetConnectedConnections(False).Values
                        For Each WireOrNetBranch As VeltaNoWire In CurrentConnection.AssociatedWires.List
                            Select Case True
                                'Junction single wire/cable
                                Case (Not WireOrNetBranch.SourceConnectedPort(True) Is Nothing AndAlso Not WireOrNetBranch.SourceConnectedPort(True).ParentTerminalJunction Is Nothing AndAlso WireOrNetBranch.SourceConnectedPort(True).ParentTerminalJunction.ParentTerminalStrip Is ParentTerminalStrip)
                                    Objects.Add(WireOrNetBranch)
                                Case (Not WireOrNetBranch.DestinationConnectedPort(True) Is Nothing AndAlso Not WireOrNetBranch.DestinationConnectedPort(True).ParentTerminalJunction Is Nothing AndAlso WireOrNetBranch.DestinationConnectedPort(True).ParentTerminalJunction.ParentTerminalStrip Is ParentTerminalStrip)
                                    Objects.Add(WireOrNetBranch)
                            End Select
                        Next

                        For Each NetBranch As VeltaNoNetBranch In CurrentConnection.AssociatedNetBranches.List
                            Dim NetBranchAsSingleWire As VeltaNoSingleWire = TryCast(NetBranch, VeltaNoSingleWire)
                            If Not NetBranchAsSingleWire Is Nothing Then
                                For Each ConnectedPort As VeltaNoConnectionPort In NetBranchAsSingleWire.GetRawConnectedPorts
                                    If Not ConnectedPort.ParentTerminalJunction Is Nothing AndAlso ConnectedPort.ParentTerminalJunction.ParentTerminalStrip Is ParentTerminalStrip Then
                                        Objects.Add(NetBranchAsSingleWire)
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    Next
                End If
            Next
        Catch ex As Exception
            Objects = New List(Of VeltaNoObject)
        End Try
        Return Objects
    End Function

    ''' <summary>
    ''' Returns a one-item list holding the strip, or an empty list when the junction is outside any
    ''' strip.
    ''' </summary>
    Private Function GetParentTerminalStrip() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        If Not ParentTerminalStrip Is Nothing Then
            ReturnList.Add(ParentTerminalStrip)
        End If
        Return ReturnList
    End Function

    '''<summary>
    ''' Returns a list of nets connected to list of ports managed by the terminal.
    ''' </summary>
    Public Function GetNets() As List(Of VeltaNoObject)
        ' Nets are first gathered into a VeltaNoDictionary and then copied into the list the query
        ' engine expects; an exception yields an empty list.
        Dim ReturnList As New List(Of VeltaNoObject)
        Dim ConnectedNets As New VeltaNoDictionary
        Try
            For Each ConnectionPort As VeltaNoConnectionPort In ConnectionPorts.List
                Dim CurrentNet As VeltaNoEquipotential = ConnectionPort.ConnectedNet
                If Not CurrentNet Is Nothing Then
                    ConnectedNets.Add(CurrentNet)
                End If
            Next
            For Each CurrentNet As VeltaNoEquipotential In ConnectedNets.List
                ReturnList.Add(CurrentNet)
            Next
        Catch ex As Exception
            ReturnList = New List(Of VeltaNoObject)
        End Try
        Return ReturnList
    End Function

    ''' <summary>
    ''' Wraps the side port in a one-item list for the query engine; an exception gives an empty
    ''' list.
    ''' </summary>
    Private Function GetSideAPort() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        Try
            ReturnList.Add(GetSidePort(Sides.A))
        Catch ex As Exception
            ReturnList = New List(Of VeltaNoObject)
        End Try
        Return ReturnList
    End Function

    Private Function GetSideBPort() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        Try
            ReturnList.Add(GetSidePort(Sides.B))
        Catch ex As Exception
            ReturnList = New List(Of VeltaNoObject)
        End Try
        Return ReturnList
    End Function

    ''' <summary>
    ''' LabelPropertyNotUsed is always True, so the first branch runs exactly when the side port has
    ''' a non-blank label. Otherwise the WorkIDs of the side's nets are joined with Separator. If
    ''' both give blank text, the text of the first connection carrying ConnectionText at that side
    ''' is used. Any exception returns an empty string.
    ''' </summary>
    Public Function GetLabelForSide(ByVal Side As VeltaNoTerminalStrip.Sides, ByVal Separator As String) As String
        Dim ReturnListLabel As String = ""
        Dim LabelPropertyNotUsed As Boolean = True
        Try
            'Return side label
            If LabelPropertyNotUsed = (GetSidePort(Side).Label.Trim <> "") Then
                ReturnListLabel = GetSidePort(Side).Label
            Else
                'Return net Label
                For Each ResultItem As VeltaNoEquipotential In GetNetForSide(Side)
                    If ReturnListLabel.Trim <> "" Then
                        ReturnListLabel &= Separator
                    End If
                    ReturnListLabel &= ResultItem.WorkIDProperty.GetValue(ResultItem)
                Next
            End If

            'Search for the first side connection label line if nothing has been found so far
            If ReturnListLabel.Trim = "" Then
                Dim SidePort As VeltaNoConnectionPort = GetSidePort(Side)
                If Not SidePort Is Nothing Then
                    Dim SSidePort As VeltaNoConnectionPoint = SidePort.LinkedConnectionPoint
                    If Not SSidePort Is Nothing Then
                        For Each ConnectionLine As VeltaNoConnection In SSidePort.GetConnectedConnections(False).Values
                            If Not ConnectionLine.ConnectionText Is Nothing Then
                                ReturnListLabel = ConnectionLine.ConnectionText.Value
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If

        Catch ex As Exception
            ReturnListLabel = ""
        End Try
        Return ReturnListLabel
    End Function

    '''<summary>
    ''' Returns connected nets for the side given as argument.<br></br>
    ''' If called by two ports connected through bridge - flow through junction. the result will be the same for both ports.<br></br>
    ''' If called by two ports connected through bridge - NOT flow through junction. the result will be the same for both bridge but not the common one between the two sides.<br></br>
    ''' If called by two single sided, flow through joinctions connected through a bridges the result will be the same for both ports.<br></br>
    ''' If called by two single sided, noflow through joinctions connected through a bridges the result will be the same for only the port at the bridge.<br></br>
    ''' </summary>
    Private Function GetNetForSide(ByVal Side As VeltaNoTerminalStrip.Sides) As List(Of VeltaNoObject)
        ' On a flow-through junction both sides share one net, so side A's port answers for either
        ' side. Otherwise only the requested side's port is checked. An exception returns an empty
        ' list.
        Try
            Dim NetList As New List(Of VeltaNoObject)
            Select Case FlowThrough
                Case True
                    'Return both sides and support the fact that there is a single linked equipotential
                    Dim PortA As VeltaNoConnectionPort = GetSidePort(Sides.A)
                    If Not PortA Is Nothing Then
                        Dim ConnectedNet As VeltaNoEquipotential = PortA.ConnectedNet
                        If Not ConnectedNet Is Nothing Then
                            NetList.Add(ConnectedNet)
                        End If
                    End If
                Case False
                    'Return only one side(We may also need to check the grouped information set to reach all the connected side - Blocked for the moment)
                    Dim ThisPort As VeltaNoConnectionPort = GetSidePort(Side)
                    If ThisPort Is Nothing Then Return NetList

                    If Not ThisPort.ConnectedNet Is Nothing Then
                        NetList.Add(ThisPort.ConnectedNet)
                    End If
            End Select
            Return NetList
        Catch ex As Exception
            Return New List(Of VeltaNoObject)
        End Try
    End Function

    ''' <summary>
    ''' Uses the first connected junction of the bridge family and collects the displayed numbers of
    ''' connections at all its ports, skipping blanks and duplicates. For example, with "12/14"
    ''' already built and the next number "14", splitting on "/" finds it, so it is skipped. The
    ''' result is empty when the family has no connected junction.
    ''' </summary>
    Private Function GetConnectedWireTextValues(Optional ByVal Separator As String = "/") As String
        Dim ReturnValue As String = ""
        Dim CurrentBridgeFamily As VeltaNoBridgeFamily = GetBridgeFamily()
        Dim FirstJunction As VeltaNoTerminalJunction = CurrentBridgeFamily.GetFirstConnectedJunction
        If FirstJunction Is Nothing Then Return ""
        For Each ConnectionPort As VeltaNoConnectionPort In FirstJunction.ConnectionPorts.List
            If Not ConnectionPort.LinkedConnectionPoint Is Nothing Then
                Dim ConnectionItems As Dictionary(Of VeltaNoConnectionPoint, VeltaNoConnection) = ConnectionPort.LinkedConnectionPoint.GetConnectedConnections(False)
                For Each ResultConnection As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In ConnectionItems
                    Dim Connection As VeltaNoConnection = ResultConnection.Value
                    Dim ConnectionNumber As String = Connection.GetDisplayedNumber
                    If ConnectionNumber <> "" AndAlso Array.IndexOf(ReturnValue.Split(New String() {Separator}, StringSplitOptions.None), ConnectionNumber) < 0 Then
                        If ReturnValue.Trim <> "" Then
                            ReturnValue &= Separator
                        End If
                        ReturnValue &= ConnectionNumber
                    End If
                Next
            End If
        Next

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Same one-or-zero-item list as GetParentTerminalStrip, served under a different query name.
    ''' </summary>
    Private Function GetTerminalStrip() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        If Not ParentTerminalStrip Is Nothing Then
            ReturnList.Add(ParentTerminalStrip)
        End If
        Return ReturnList
    End Function

#End Region

#Region "Connection"
    ''' <summary>
    ''' The requested side is first mapped through the strip's inversion. Candidates come from
    ''' GetConnectedThroughSchematics. For non-flow-through junctions they are narrowed to ports on
    ''' the same net as the side port. Ports owned by this junction are dropped, the rest must pass
    ''' the location rule, and the result is sorted by port text unless Unsorted is set. Exceptions
    ''' are swallowed, so a partial list may be returned.
    ''' </summary>
    Public Function PotentialPortsToConnect(ByVal Side As VeltaNoTerminalStrip.Sides, Optional ByVal FilterBridged As Boolean = True, Optional ByVal Unsorted As Boolean = False) As VeltaNoDictionary
        Dim FilteredConnectedDict As New VeltaNoDictionary
        Try
            ' An unlocated strip offers no candidates; the caller then falls back to schematic
            ' connectivity.
            If Not ParentTerminalStrip.IsLocated Then Return FilteredConnectedDict
            Side = GetSideBasedOnInvertedStatus(Side)
            'Get ConnectionPort head through connected elements, remove self(Does not matter for flowthrough) and filter on location matching.(or sensors,..)
            Dim InitialConnectedThroughSchematicsDict As VeltaNoDictionary = GetConnectedThroughSchematics(Side)
            If Not FlowThrough Then
                'Keep in the connected through schematics only ports belonging to the same net.(if possible)
                Dim CurrentSidePort As VeltaNoConnectionPort = GetSidePort(Side)
                If Not CurrentSidePort Is Nothing Then
                    Dim SideNet As VeltaNoEquipotential = CurrentSidePort.ConnectedNet
                    If Not SideNet Is Nothing Then
                        ' Iterates backwards because entries are removed by index position during
                        ' the loop.
                        For ObjectIndex As Integer = InitialConnectedThroughSchematicsDict.Count - 1 To 0 Step -1
                            Dim CurrentGraphicalPort As VeltaNoConnectionPort = TryCast(InitialConnectedThroughSchematicsDict.List(ObjectIndex), VeltaNoConnectionPort)
                            If Not CurrentGraphicalPort Is Nothing AndAlso CurrentGraphicalPort.ConnectedNet IsNot SideNet Then
                                InitialConnectedThroughSchematicsDict.Remove(CurrentGraphicalPort)
                            End If
                        Next
                    End If
                End If
            End If

            For Each CurrentConnectedPort As VeltaNoConnectionPort In InitialConnectedThroughSchematicsDict.List
                If Not CurrentConnectedPort.ParentWorkObject Is Nothing AndAlso CurrentConnectedPort.ParentWorkObject IsNot Me Then
                    Dim UseConnectedSidePort As Boolean
                    Select Case Side
                        Case Sides.A
                            UseConnectedSidePort = False
                        Case Else
                            UseConnectedSidePort = True
                    End Select

                    Dim MatchingFound As Boolean = False
                    ' Location matching is skipped for ground objects, for non-flow-through
                    ' junctions and for strips that do not filter by location. In those cases
                    ' every remaining candidate is accepted.
                    If CurrentConnectedPort.ParentWorkObject.IsGround Or Not FlowThrough Or (Not ParentTerminalStrip Is Nothing AndAlso Not ParentTerminalStrip.FilterByLocations) Then
                        'If the junction is used as placeholder for a ground symbol, location matching is not mandatory
                        'If the junction is NOT flow through, Location matching is also not needed as the link is on the simple name content
                        MatchingFound = True
                    Else
                        ' Side B accepts ports whose owner is located in the strip's location;
                        ' side A accepts ports located anywhere else. For example, with the strip
                        ' in cabinet X, a field device outside X is offered on side A and a device
                        ' inside X on side B.
                        Select Case UseConnectedSidePort
                            Case True
                                If CurrentConnectedPort.ParentWorkObject.LocatedIn Is ParentTerminalStrip(False) Then
                                    MatchingFound = True
                                End If
                            Case False
                                If CurrentConnectedPort.ParentWorkObject.LocatedIn IsNot ParentTerminalStrip(False) Then
                                    MatchingFound = True
                                End If
                        End Select
                    End If
                    If MatchingFound Then
                        FilteredConnectedDict.Add(CurrentConnectedPort)
                    End If
                End If
            Next
        Catch ex As Exception
        End Try

        If Unsorted Then
            Return New VeltaNoDictionary(FilteredConnectedDict)
        Else
            ' Keys are the port's text value CurrentPort(True), so the order is alphabetical by
            ' that text; the sorted values are then copied back into a plain VeltaNoDictionary.
            Dim SortedDictionary As New VeltaNoSortedDictionary
            For Each CurrentPort As VeltaNoConnectionPort In FilteredConnectedDict.List
                SortedDictionary.Add(CurrentPort(True), CurrentPort)
            Next

            Dim ResultingSortedDictionary As New VeltaNoDictionary
            For Each CurrentPort As VeltaNoConnectionPort In SortedDictionary.List
                ResultingSortedDictionary.Add(CurrentPort)
            Next

            Return ResultingSortedDictionary
        End If
    End Function

    ''' <summary>
    ''' On an unlocated strip the list stays empty and ResultString is replaced by the schematic
    ''' label. On a located strip the formatted entries are appended to whatever ResultString
    ''' already holds, each wrapped in parentheses and separated by vbCrLf, whatever Separator is
    ''' given.
    ''' </summary>
    Private Function GetAvailableConnectedTo(ByVal Side As VeltaNoTerminalStrip.Sides, Optional ByRef ResultString As String = "", Optional ByVal Separator As String = vbCrLf, Optional ByVal FilterOutWired As Boolean = True, Optional ByVal Unsorted As Boolean = False) As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        Select Case ParentTerminalStrip.IsLocated
            Case True
                Dim FilteredConnectedDict As VeltaNoDictionary = PotentialPortsToConnect(Side, , Unsorted)
                For Each Port As VeltaNoConnectionPort In FilteredConnectedDict.List
                    ReturnList.Add(Port)
                Next

                'Filter out ports already connected to other levels(special case)
                If FilterOutWired Then
                    If ReturnList.Count > 0 Then
                        Dim PortToCheckWiring As VeltaNoConnectionPort = GetSidePort(Side)
                        Dim PortsToCheckWiringDictionary As New VeltaNoDictionary(FilteredConnectedDict)
                        Dim AlreadyListedConnectionPorts As New VeltaNoDictionary
                        Dim AlreadyListedJunctions As New HashSet(Of String)
                        Dim GroupedConnectionInfo As New VeltaNoGroupedConnectionsNetList
                        PortToCheckWiring.GetGroupedConnections(AlreadyListedJunctions, GroupedConnectionInfo, , AlreadyListedConnectionPorts)
                        For Each CurrentConnectionPort As VeltaNoConnectionPort In AlreadyListedConnectionPorts.List()
                            If Not CurrentConnectionPort.ParentTerminalJunction Is Nothing Then
                                'Remove potential ports if side A or side B levels are already connected to these ports.
                                Dim PortCheckingBucket As New List(Of VeltaNoObject)
                                Dim SideAPort As VeltaNoConnectionPort = CurrentConnectionPort.ParentTerminalJunction.GetSidePort(Sides.A)
                                If SideAPort IsNot PortToCheckWiring Then
                                    PortCheckingBucket.AddRange(CurrentConnectionPort.ParentTerminalJunction.GetConnectedTo(Sides.A, ""))
                                End If
                                Dim SideBPort As VeltaNoConnectionPort = CurrentConnectionPort.ParentTerminalJunction.GetSidePort(Sides.B)
                                If SideBPort IsNot PortToCheckWiring Then
                                    PortCheckingBucket.AddRange(CurrentConnectionPort.ParentTerminalJunction.GetConnectedTo(Sides.B, ""))
                                End If
                                For Each ConnectedPort As VeltaNoConnectionPort In PortCheckingBucket
                                    If ReturnList.Contains(ConnectedPort) Then
                                        ReturnList.Remove(ConnectedPort)
                                    End If
                                Next

                                If ReturnList.Count = 0 Then Exit For
                            End If
                        Next
                    End If
                End If
                'Generate available side A/B displayed string
                For Each Port As VeltaNoConnectionPort In ReturnList
                    If ResultString <> "" Then ResultString &= vbCrLf
                    ResultString &= "(" & Port.GetExtendedID & ")"
                Next

            Case Else
                Dim DiagramPort As VeltaNoConnectionPort = GetSidePort(Side)
                ResultString = GetConnectedThroughSchematicsLabel(Side)
        End Select
        Return ReturnList
    End Function

    ''' <summary>
    ''' A bridged junction reports the grouped ports of its whole bridge family, itself included, so
    ''' connectivity spans all bridged levels; otherwise the base behaviour applies.
    ''' </summary>
    Public Overrides Function GetExtendedGroupedConnectionPorts() As VeltaNoDictionary
        Dim OutputDict As New VeltaNoDictionary
        If IsBridged Then
            Dim Family As VeltaNoDictionary = GetBridgeFamily()
            For Each JunctionLevel As VeltaNoTerminalJunction In Family.List
                For Each NewPort As VeltaNoConnectionPort In JunctionLevel.GroupedConnectionPorts.List
                    OutputDict.Add(NewPort)
                Next
            Next
        Else
            OutputDict = MyBase.GetExtendedGroupedConnectionPorts()
        End If
        Return OutputDict
    End Function
    '''<summary>
    ''' Returns a list of object in ChildrenJunction which are connected to one of the side of the terminal.
    ''' It is either retrieved thanks to the schematics connectivity information or thanks to the saved ConnectedSideX properties.
    ''' </summary>
    '''<param name="Side">
    ''' Define the side for which you are searching for connected ports(Side A or Side B).
    ''' </param>
    '''<param name="ResultString">
    ''' Output parameter defining what is displayed on variable.
    ''' </param>
    '''<param name="Separator">
    ''' Define the separator to be used in the output ResultString in case connected lugs number is above one.<br></br>
    ''' By default: \r\n.
    ''' </param>
    Public Function GetConnectedTo(ByVal Side As VeltaNoTerminalStrip.Sides, Optional ByRef ResultString As String = "", Optional ByVal Separator As String = vbCrLf) As List(Of VeltaNoObject)
        ' Results are cached per side in the shared connected-to cache. A stored not-connected
        ' flag wins first. On a located strip the stored IDs are matched against the candidate
        ' ports. On an unlocated strip the schematic connection points are walked. The formatted
        ' string is always rebuilt from the cache with the current Separator. On failure the list
        ' and string are empty.
        Try
            Dim ReturnCash As VeltaNoConnectedToCash = GetOrCreateCashedConnectedToForJunction()
            If Not ReturnCash.AreSideReturnValuesCashed(Side) Then
                Dim CurrentSidePort As VeltaNoConnectionPort = GetSidePort(Side)

                Dim StoredInfo As String = GetStoredConnectedTo(Side)
                Select Case True
                    ' A forced not-connected side shows "(N/C)", or "* (N/C)" when the session
                    ' highlights forced states, or nothing if the strip hides N/C markers.
                    Case StoredInfo = cstNotConnectedFlag
                        If ParentTerminalStrip.ShowNCForNotConnected Then
                            Dim ConnectionInfo As String = "(N/C)"
                            If Session.ShowTerminalForcedNC Then ConnectionInfo = "* " & ConnectionInfo

                            ReturnCash.SetReturnString(Side, ConnectionInfo)
                        Else
                            ReturnCash.SetReturnString(Side, "")
                        End If
                        ReturnCash.SetReturnList(Side, New List(Of VeltaNoObject))
                    Case ParentTerminalStrip.IsLocated
                        Dim GraphicalPortsToConnectFirstUnitDict As VeltaNoDictionary = Nothing
                        Dim GraphicalPortsToConnect As VeltaNoDictionary = PotentialPortsToConnect(Side)
                        Dim ConnectedElementDict As VeltaNoDictionary = GetConnectedElement(GraphicalPortsToConnect, StoredInfo)
                        Select Case True
                            ' No candidates and the strip shows N/C markers: the side is displayed
                            ' as "(N/C)". With markers hidden, this case does not apply and the
                            ' Case Else branch runs over an empty match set, giving an empty list
                            ' and empty text.
                            Case GraphicalPortsToConnect.Count() = 0 AndAlso ParentTerminalStrip.ShowNCForNotConnected
                                ReturnCash.SetReturnString(Side, "(N/C)")

                                ReturnCash.SetReturnList(Side, New List(Of VeltaNoObject))

                            ' With nothing stored but exactly one candidate, that candidate is
                            ' used automatically, unless the strip reports it as stored-connected
                            ' elsewhere. In that case nothing is written to the cache for this
                            ' side.
                            Case ConnectedElementDict.Count() = 0 AndAlso GraphicalPortsToConnect.Count() = 1
                                'Looks for ports to go alonside connected port in order to bridge connectivity information with the schematics.
                                Dim ConnectedPort As VeltaNoConnectionPort = TryCast(GraphicalPortsToConnect.List(0), VeltaNoConnectionPort)
                                If Not ParentTerminalStrip Is Nothing AndAlso ParentTerminalStrip.IsPortStoredConnected(ConnectedPort) Then ConnectedPort = Nothing

                                If Not ConnectedPort Is Nothing Then
                                    If Not ReturnCash.AreSideReturnValuesCashed(Side) Then
                                        Dim ReturnObjects As New List(Of VeltaNoObject)
                                        Dim ResultingString As String = ""
                                        ReturnObjects.Add(ConnectedPort)
                                        ResultingString = ConnectedPort.GetExtendedID
                                        'Linked equipotential case. Modify extended information as we can not be sure that it corresponds to the true connected way:
                                        If (IsBridged And FlowThrough) Or (FlowThrough And Not ParentTerminalStrip.FilterByLocations) Then
                                            Dim ShowUnresolvedWrittenInfo As Boolean = ParentTerminalStrip.ShowUnresolvedConnectivityInfo
                                            If ShowUnresolvedWrittenInfo Then
                                                ResultingString = "(" & ResultingString & ")"
                                            Else
                                                ResultingString = ""
                                            End If
                                        End If
                                        ReturnCash.SetReturnList(Side, ReturnObjects)
                                        ReturnCash.SetReturnString(Side, ResultingString)
                                    End If
                                End If
                            ' Several candidates and no stored choice give an empty list. The text
                            ' is "(TBD)" when the strip shows unresolved connectivity, so the user
                            ' knows a choice is required.
                            Case ConnectedElementDict.Count() = 0 AndAlso GraphicalPortsToConnect.Count() > 1
                                'If the schematic and stored connectivity informations are different, we display an unresolved connectivity message.
                                Dim ReturnObjects As New List(Of VeltaNoObject)
                                Dim ResultingString As String = ""
                                If StoredInfo = cstNotConnectedFlag Then
                                    ResultingString = ""
                                    If ParentTerminalStrip.ShowNCForNotConnected Then
                                        ResultingString = "(N/C)"
                                    End If
                                Else
                                    GraphicalPortsToConnectFirstUnitDict = GraphicalPortsToConnect
                                    If GraphicalPortsToConnect.Count > 1 AndAlso ParentTerminalStrip.ShowUnresolvedConnectivityInfo Then
                                        ResultingString = "(TBD)"
                                    End If
                                End If
                                ReturnCash.SetReturnList(Side, ReturnObjects)
                                ReturnCash.SetReturnString(Side, ResultingString)
                            ' Stored IDs matched one or more candidates; those ports become the
                            ' result and their extended IDs are joined with Separator.
                            Case Else
                                Dim ReturnObjects As New List(Of VeltaNoObject)
                                Dim ResultingString As String = ""

                                GraphicalPortsToConnectFirstUnitDict = ConnectedElementDict
                                For Each ResultPort As VeltaNoConnectionPort In GraphicalPortsToConnectFirstUnitDict.List
                                    ReturnObjects.Add(ResultPort)

                                    If ResultingString <> "" Then ResultingString &= Separator
                                    ResultingString &= ResultPort.GetExtendedID
                                Next

                                ReturnCash.SetReturnList(Side, ReturnObjects)
                                ReturnCash.SetReturnString(Side, ResultingString)
                        End Select
                    Case Else
                        Dim ReturnObjects As New List(Of VeltaNoObject)
                        Dim ResultingString As String = ""
                        ReturnObjects = GetConnectedElements(CurrentSidePort, ResultingString, Separator)
                        ReturnCash.SetReturnList(Side, ReturnObjects)
                        ReturnCash.SetReturnString(Side, ResultingString)
                End Select
            End If
            ResultString = ReturnCash.GetFormatedReturnString(Side, Separator)

            Return ReturnCash.GetCashedReturnList(Side)
        Catch ex As Exception
            If Not ResultString Is Nothing Then ResultString = ""
            Return (New List(Of VeltaNoObject))
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored value of the physical side after inversion, so on an inverted strip a
    ''' request for side A returns ConnectedSideB. SaveConnectedSideInformation applies the same
    ''' mapping, so a write and a read for the same side meet.
    ''' </summary>
    Public Function GetStoredConnectedTo(ByVal Side As VeltaNoTerminalStrip.Sides) As String
        Side = GetSideBasedOnInvertedStatus(Side)
        Select Case Side
            Case Sides.A
                Return ConnectedSideA
            Case Else
                Return (ConnectedSideB)
        End Select
    End Function

    ''' <summary>
    ''' The FlowThrough parameter shadows the junction's own property and defaults to False. It is
    ''' handed to GetConnectedConnectionPoints, so the caller's value, not the junction's setting,
    ''' decides whether traversal flows through. Points representing the side port itself are
    ''' skipped. The separator is only inserted once ResultString has non-blank text.
    ''' </summary>
    Private Function GetConnectedElements(ByVal SidePort As VeltaNoConnectionPort, ByRef ResultString As String, ByVal Separator As String, Optional ByVal FlowThrough As Boolean = False) As List(Of VeltaNoObject)
        Dim ReturnCachedValue As New List(Of VeltaNoObject)
        If Not SidePort.LinkedConnectionPoint Is Nothing Then
            For Each LocalConnectedConnectionPoint As VeltaNoConnectionPoint In SidePort.LinkedConnectionPoint.GetConnectedConnectionPoints(, , FlowThrough)
                If Not LocalConnectedConnectionPoint.RepresentedConnectionPort Is Nothing AndAlso Not LocalConnectedConnectionPoint.RepresentedConnectionPort Is SidePort Then
                    ReturnCachedValue.Add(LocalConnectedConnectionPoint.RepresentedConnectionPort)
                    If ResultString.Trim <> "" Then ResultString &= Separator
                    ResultString &= LocalConnectedConnectionPoint.RepresentedConnectionPort(True)
                End If
            Next
        End If
        Return ReturnCachedValue
    End Function

    Private Function GetConnectedElement(ByVal PotentialPorts As VeltaNoDictionary, ByVal ConnectedToSavedValue As String) As VeltaNoDictionary
        Dim ReturnDict As New VeltaNoDictionary
        ' A blank stored value or the not-connected flag means there is no stored selection, so
        ' nothing is matched.
        If ConnectedToSavedValue.Trim = "" Or ConnectedToSavedValue = cstNotConnectedFlag Then
            Return ReturnDict
        End If

        Dim ConnectedToSavedValues() As String = ConnectedToSavedValue.Split(","c)
        For Each IterationSavedValue As String In ConnectedToSavedValues
            For Each Port As VeltaNoConnectionPort In PotentialPorts.List
                ' The match is a substring test on the port ID, not an equality test. Each
                ' comma-separated stored piece selects every candidate whose ID contains it.
                If Port.ID.Contains(IterationSavedValue) Then
                    ReturnDict.Add(Port)
                End If
            Next
        Next
        Return (ReturnDict)
    End Function

    ''' <summary>
    ''' True when the port belongs to another member of this junction's bridge family, matched by
    ''' port ID.
    ''' </summary>
    Private Function IsPortConnectedThroughBridge(ByVal ConnectedPort As VeltaNoConnectionPort) As Boolean
        Dim BridgeFamilyDictionary As VeltaNoDictionary = GetBridgeFamily()
        For Each Level As VeltaNoTerminalJunction In BridgeFamilyDictionary.List
            If Not Level Is Me Then
                If Level.GroupedConnectionPorts.ContainsKey(ConnectedPort.ID) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the ports of this junction's equipotential, or an empty dictionary when
    ''' GetEquipotential finds none.
    ''' </summary>
    Public Function GetConnectedThroughEquipotential() As VeltaNoDictionary
        Dim ReturnValue As New VeltaNoDictionary
        Dim Equipotential As VeltaNoEquipotential = GetEquipotential()
        If Equipotential Is Nothing Then Return ReturnValue
        Return Equipotential.GetConnectedPorts
    End Function

    '''<summary>
    ''' Returns the schematic connectivity head through connections for side given as argument filtered on IEC side(locations present or other component no barrier)
    ''' </summary>
    Public Function GetConnectedThroughSchematics(ByVal Side As VeltaNoTerminalStrip.Sides) As VeltaNoDictionary
        ' Every sub-junction of the strip computes its bridge family first, so the strip's
        ' CashedBridgeFamilies covers the whole strip. The candidate ports of every family sharing
        ' this family's common net are then merged. The Side argument is not used. When this
        ' family has no common net, the result is empty. Any exception, including a missing parent
        ' strip, also gives an empty result.
        Try
            Dim ReturnDictionary As New VeltaNoDictionary
            For Each Junction As VeltaNoTerminalJunction In ParentTerminalStrip.AllSubJunctions.List
                Junction.GetBridgeFamily()
            Next

            Dim CurrentBridgeFamily As VeltaNoBridgeFamily = GetBridgeFamily()
            Dim BridgeFamilyEquipotential As VeltaNoEquipotential = CurrentBridgeFamily.CommonNet

            For Each BridgeFamilyInformation As VeltaNoBridgeFamily In ParentTerminalStrip.CashedBridgeFamilies.Values
                If Not BridgeFamilyEquipotential Is Nothing AndAlso BridgeFamilyInformation.CommonNet Is BridgeFamilyEquipotential Then
                    For Each CurrentPort As VeltaNoConnectionPort In BridgeFamilyInformation.PotentialPortsToConnect.List
                        ReturnDictionary.Add(CurrentPort)
                    Next
                End If
            Next

            Return ReturnDictionary
        Catch ex As Exception
            Return New VeltaNoDictionary
        End Try
    End Function

    ''' <summary>
    ''' Used when the strip is not located. Side A lists schematic ports in a different location
    ''' from the side port, and side B lists those in the same location, one extended ID per line.
    ''' </summary>
    Private Function GetConnectedThroughSchematicsLabel(ByVal Side As VeltaNoTerminalStrip.Sides) As String
        'Filter connected Ports through schematics to those connected with the same link label
        Dim DiagramPort As VeltaNoConnectionPort = GetSidePort(Side)
        Dim ResultString As String = ""
        Dim ConnectedThroughSchematics As VeltaNoDictionary = DiagramPort.ConnectedThroughConnections(True)
        For Each ConnectedThroughSchematicsObject As VeltaNoObject In ConnectedThroughSchematics.List
            Dim ConnectedThroughSchematicsPort As VeltaNoConnectionPort = TryCast(ConnectedThroughSchematicsObject, VeltaNoConnectionPort)
            If Not ConnectedThroughSchematicsPort Is Nothing Then
                Select Case Side
                    Case Sides.A
                        If Not ConnectedThroughSchematicsPort.LocatedIn Is DiagramPort.LocatedIn Then
                            If ResultString <> "" Then ResultString &= vbCrLf
                            ResultString &= ConnectedThroughSchematicsPort.GetExtendedID
                        End If
                    Case Else
                        If ConnectedThroughSchematicsPort.LocatedIn Is DiagramPort.LocatedIn Then
                            If ResultString <> "" Then ResultString &= vbCrLf
                            ResultString &= ConnectedThroughSchematicsPort.GetExtendedID
                        End If
                End Select
            End If
        Next
        Return ResultString
    End Function

    ''' <summary>
    ''' Side A maps to the first port and side B to the second. On a strip with inverted sides the
    ''' pair is swapped, so callers can always ask by logical side.
    ''' </summary>
    Public Function GetSidePort(ByVal Side As VeltaNoTerminalStrip.Sides) As VeltaNoConnectionPort
        Dim ReturnValue As VeltaNoConnectionPort = Nothing
        Select Case Side
            Case Sides.A
                ReturnValue = ConnectionPort1
            Case Sides.B
                ReturnValue = ConnectionPort2
        End Select

        'If the lug belongs to a terminal strip with inverted sides, the connected SideA result is the connection point of side B and reciprocally
        'Return inverted sides for reccursive connection info.
        If Not ParentTerminalStrip Is Nothing AndAlso ParentTerminalStrip.InvertSides Then
            ReturnValue = GetOtherSidePort(ReturnValue)
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns the opposite side port; any other port, including the bridge port or Nothing, gives
    ''' Nothing.
    ''' </summary>
    Private Function GetOtherSidePort(ByVal SourcePort As VeltaNoConnectionPort) As VeltaNoConnectionPort
        Select Case True
            Case SourcePort Is ConnectionPort1
                Return ConnectionPort2
            Case SourcePort Is ConnectionPort2
                Return ConnectionPort1
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' The reverse of GetSidePort. It needs a parent strip to read InvertSides, and any port that
    ''' is not side A, including the bridge port, is reported as side B.
    ''' </summary>
    Private Function GetPortSide(ByVal Port As VeltaNoConnectionPort) As VeltaNoTerminalStrip.Sides
        Dim CurrentSideA As VeltaNoConnectionPort = ConnectionPort1
        If ParentTerminalStrip.InvertSides Then
            CurrentSideA = GetOtherSidePort(CurrentSideA)
        End If
        Select Case True
            Case Port Is CurrentSideA
                Return Sides.A
            Case Else
                Return Sides.B
        End Select
    End Function

    ''' <summary>
    ''' Lists the bridge family minus this junction. On flow-through junctions that includes
    ''' same-net junctions added by GetBridgeFamily, not only those joined by bridge links.
    ''' </summary>
    Private Function GetBridgedWith() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        For Each Junction As VeltaNoTerminalJunction In GetBridgeFamily.List
            If Not Junction Is Me Then
                ReturnList.Add(Junction)
            End If
        Next
        Return ReturnList
    End Function

    ''' <summary>
    ''' Only the two side ports are returned; the bridge port is left out.
    ''' </summary>
    Private Function GetPorts() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        If Not ConnectionPort1 Is Nothing Then
            ReturnList.Add(ConnectionPort1)
        End If
        If Not ConnectionPort2 Is Nothing Then
            ReturnList.Add(ConnectionPort2)
        End If
        Return ReturnList
    End Function
#End Region

#Region "UI"
    ''' <summary>
    ''' Strip-level tools are only offered when the junction is in a strip. The "Remove bridge" item
    ''' only appears while IsBridged is true, which is why bridge commands refresh the ribbon. For
    ''' junctions on a terminal, double-click opens the terminal explorer. The base class then adds
    ''' its own items.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        End If

        If Not ParentTerminalStrip Is Nothing Then
            'Terminal strip title tab
            Dim TerminalStripTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")

            Dim JunctionSection As VeltaNoRibbonTabSection = TerminalStripTab.GetOrCreateSection("General")
            JunctionSection.MaxLargeItemsPerColumn = 3

            'Bridge junctions
            JunctionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Compulsory, True, "CreateTerminalBridge", VeltaNoRibbonItem.Sizes.Large, "Add bridge", Me, cstBridgeJunctions, True, False, Nothing, False, "")

            JunctionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "ClearForcedConnectedInfo", VeltaNoRibbonItem.Sizes.Large, "Clear forced connection information for both sides.", Me, cstClearSavedConnectionInfoOnBothSides, True, False, Nothing, False, "Clear connection for junction")

            JunctionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, cstFlipJunction, VeltaNoRibbonItem.Sizes.Large, "Flip junction", Me, cstFlipJunction, True, False, Nothing, False, "")

            If IsBridged Then
                JunctionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "RemoveTerminalBridge", VeltaNoRibbonItem.Sizes.Large, "Remove bridge", Me, cstRemoveBridge, True, False, Nothing, False, "")
            End If
        End If

        If Not ParentTerminal Is Nothing Then
            Dim HomeTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
            Dim OpenViewSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("OpenView")

            Dim ExploreTerminalItem As VeltaNoRibbonItem = OpenViewSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, cstExploreTerminal, VeltaNoRibbonItem.Sizes.Large, "Explore terminal", Me, cstExploreTerminal, True, False, Nothing, False, "")
            UIMenuAndRibbonTemplate.RibbonItemToCallForDoubleClick = ExploreTerminalItem
        End If

        Return MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
    End Function

    ''' <summary>
    ''' Each command is wrapped in an Initialise/Close user function call pair. Bridge and
    ''' remove-bridge use the Session versions; flip and clear use the object's own versions. After
    ''' removing a bridge the ribbon is rebuilt, because "Remove bridge" depends on IsBridged.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case cstBridgeJunctions
                Session.InitialiseUserFunctionCall(cstBridgeJunctions, True)
                BridgeJunctions(RibbonItem)
                Session.CloseUserFunctionCall(cstBridgeJunctions, True)

            Case cstRemoveBridge
                Session.InitialiseUserFunctionCall(cstRemoveBridge, True)
                RemoveBridge()
                Session.CloseUserFunctionCall(cstRemoveBridge, True)
                If Not Session.ActiveUI Is Nothing Then
                    Session.ActiveUI.SetRibbon()
                End If

            Case cstDefineWireSideA
                Session.InitialiseUserFunctionCall(cstDefineWireSideA, True)
                WireSide(Sides.A)
                Session.CloseUserFunctionCall(cstDefineWireSideA, False)

            Case cstDefineWireSideB
                Session.InitialiseUserFunctionCall(cstDefineWireSideB, True)
                WireSide(Sides.B)
                Session.CloseUserFunctionCall(cstDefineWireSideB, False)

            Case cstRemoveWiresSideA
                Session.InitialiseUserFunctionCall(cstRemoveWiresSideA, True)
                RemoveWireForSide(Sides.A)
                Session.CloseUserFunctionCall(cstRemoveWiresSideA, False)

            Case cstRemoveWiresSideB
                Session.InitialiseUserFunctionCall(cstRemoveWiresSideB, True)
                RemoveWireForSide(Sides.B)
                Session.CloseUserFunctionCall(cstRemoveWiresSideB, False)

            Case cstExploreTerminal
                ExploreTerminal()

            Case cstFlipJunction
                InitialiseUserFunctionCall(cstFlipJunction, True)
                FlipJunction(RibbonItem)
                CloseUserFunctionCall(cstFlipJunction, False)

            Case cstClearSavedConnectionInfoSideA
                InitialiseUserFunctionCall(cstClearSavedConnectionInfoSideA, True)
                ClearForcedConnectionInfoForSide(Sides.A)
                CloseUserFunctionCall(cstClearSavedConnectionInfoSideA, False)

            Case cstClearSavedConnectionInfoSideB
                InitialiseUserFunctionCall(cstClearSavedConnectionInfoSideB, True)
                ClearForcedConnectionInfoForSide(Sides.B)
                CloseUserFunctionCall(cstClearSavedConnectionInfoSideB, False)

            Case cstClearSavedConnectionInfoOnBothSides
                InitialiseUserFunctionCall(cstClearSavedConnectionInfoOnBothSides, True)
                ClearForcedConnectionInfoForBothSides()
                CloseUserFunctionCall(cstClearSavedConnectionInfoOnBothSides, False)

            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select
    End Sub

    ''' <summary>
    ''' Without an explicit set, the junctions currently selected in the active UI are cleared, and
    ''' non-junction selections are ignored. Every error is swallowed, including when there is no
    ''' active UI.
    ''' </summary>
    Private Sub ClearForcedConnectionInfoForBothSides(Optional ByVal SelectedTerminalJunctions As VeltaNoDictionary = Nothing)
        Try
            If SelectedTerminalJunctions Is Nothing Then
                SelectedTerminalJunctions = New VeltaNoDictionary
                For Each CurrentObject As VeltaNoInterfaces.IVeltaNoUIItem In Session.ActiveUI.SelectedVeltaNoUIItems.InnerList
                    Dim CurrentJunction As VeltaNoTerminalJunction = TryCast(CurrentObject.SourceVeltaNoObject, VeltaNoTerminalJunction)
                    If Not CurrentJunction Is Nothing Then
                        SelectedTerminalJunctions.Add(CurrentJunction)
                    End If
                Next
            End If

            For Each CurrentJunction As VeltaNoTerminalJunction In SelectedTerminalJunctions.List
                CurrentJunction.ClearForcedConnectionInfoForSide(Sides.A)
                CurrentJunction.ClearForcedConnectionInfoForSide(Sides.B)
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Writes an empty string, not the not-connected flag, so the side goes back to automatic
    ''' resolution in GetConnectedTo. The side is not mapped through the strip's inversion here,
    ''' unlike in SaveConnectedSideInformation.
    ''' </summary>
    Public Sub ClearForcedConnectionInfoForSide(ByVal Side As VeltaNoTerminalStrip.Sides)
        Try
            Dim CurrentPropertyDefinition As VeltaNoPropertyDefinition = Nothing
            Select Case Side
                Case Sides.A
                    CurrentPropertyDefinition = [Class]("ConnectedSideA")
                Case Else
                    CurrentPropertyDefinition = [Class]("ConnectedSideB")
            End Select
            CurrentPropertyDefinition.SetValue(Me, "")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Callers are split by their FlowThrough value: the first dictionary receives junctions whose
    ''' FlowThrough is False, the second those whose FlowThrough is True. The strip caches are reset
    ''' at the end so numbering and connectivity are recomputed.
    ''' </summary>
    Private Sub FlipJunction(ByVal RibbonItem As VeltaNoRibbonItem)
        'Filters non-flowthroug and flowthrough elements
        Dim Junctions As New VeltaNoDictionary
        Dim NonFlowThroughJunctions As New VeltaNoDictionary
        For Each CurrentCaller As VeltaNoInterfaces.IVeltaNoMenuCaller In RibbonItem.CallerObjects
            Dim CurrentJunction As VeltaNoTerminalJunction = TryCast(CurrentCaller, VeltaNoTerminalJunction)
            If Not CurrentJunction Is Nothing Then
                If Not CurrentJunction.FlowThrough Then
                    Junctions.Add(CurrentJunction)
                Else
                    NonFlowThroughJunctions.Add(CurrentJunction)
                End If
            End If
        Next

        ' For each junction with FlowThrough False, the two schematic connection points are
        ' swapped between the ports by relinking them with "Represents". The existing link to the
        ' graphical junction is passed along as the reference. If one of these junctions has no
        ' graphical junction, the whole sub returns immediately.
        For Each CurrentJunction As VeltaNoTerminalJunction In Junctions.List
            Dim LinkedGraphicalJunction As VeltaNoGraphicalTerminalJunction = Nothing
            For Each CurrentLink As VeltaNoWorkBlock In CurrentJunction.LinkedWorkBlocks.List
                LinkedGraphicalJunction = TryCast(CurrentLink, VeltaNoGraphicalTerminalJunction)
                If Not LinkedGraphicalJunction Is Nothing Then Exit For
            Next
            If LinkedGraphicalJunction Is Nothing Then Exit Sub

            Dim CurrentConnectionPoint1 As VeltaNoConnectionPoint = CurrentJunction.ConnectionPort1.LinkedConnectionPoint
            Dim CurrentConnectionPoint2 As VeltaNoConnectionPoint = CurrentJunction.ConnectionPort2.LinkedConnectionPoint
            Dim LinksWithGraphicalJunction As VeltaNoDictionary = CurrentJunction.GetLinksWithObject(LinkedGraphicalJunction)
            Dim LinkWithGraphicalJunction As VeltaNoRelationalLink = Nothing
            If LinksWithGraphicalJunction.Count > 0 Then
                LinkWithGraphicalJunction = TryCast(LinksWithGraphicalJunction.List(0), VeltaNoRelationalLink)
            End If

            CurrentConnectionPoint1.LinkWith(CurrentJunction.ConnectionPort2, "Represents", LinkWithGraphicalJunction)
            CurrentConnectionPoint2.LinkWith(CurrentJunction.ConnectionPort1, "Represents", LinkWithGraphicalJunction)
        Next
        ' For flow-through junctions the stored side strings are swapped instead. This happens
        ' only on strips that do not filter by location; strips that do filter keep their stored
        ' sides unchanged.
        For Each CurrentJunction As VeltaNoTerminalJunction In NonFlowThroughJunctions.List
            'Skip in distribution block situation
            If Not CurrentJunction.ParentTerminalStrip Is Nothing AndAlso Not CurrentJunction.ParentTerminalStrip.FilterByLocations Then
                Dim ConnectedSideATemp As String = CurrentJunction.ConnectedSideA
                Dim ConnectedSideBTemp As String = CurrentJunction.ConnectedSideB
                CurrentJunction.ConnectedSideA = ConnectedSideBTemp
                CurrentJunction.ConnectedSideB = ConnectedSideATemp
            End If
        Next

        If Not ParentTerminalStrip Is Nothing Then
            ParentTerminalStrip.ResetCashedValues(True)
        End If
    End Sub

    ''' <summary>
    ''' Needs both an active UI and a parent terminal; otherwise nothing happens.
    ''' </summary>
    Private Sub ExploreTerminal()
        If Session.ActiveUI Is Nothing Then Exit Sub
        If ParentTerminal Is Nothing Then Exit Sub
        Session.ActiveUI.ShowExplorer(ParentTerminal, VeltaNoInterfaces.VeltaNoViewSetups.HOME)
    End Sub

    ''' <summary>
    ''' Only junctions without a parent terminal can be split; otherwise a message is shown. The
    ''' copy is pasted into the same parent and moved using the child that followed this junction,
    ''' or Nothing when this was the last child. Its bridge port is then linked to this one, so both
    ''' act as bridged levels.
    ''' </summary>
    Private Function Split() As VeltaNoTerminalJunction
        If ParentTerminal IsNot Nothing Then
            Session.ShowMessage(Session.Messages.GetMessage("VeltaNoTerminalJunction_Split"))
            Return Nothing
        End If
        'Make a copy of the object and paste it in a temporary desitnation
        InternalCopy()
        Dim NewObjectCollection As List(Of VeltaNoObject) = Parent.Paste(False, True, False)
        If NewObjectCollection.Count = 0 Then Return Nothing
        Dim NewJunction As VeltaNoTerminalJunction = TryCast(NewObjectCollection.Item(0), VeltaNoTerminalJunction)
        If NewJunction Is Nothing Then Return Nothing

        'Move this newly created element right after this junction
        Dim InsertAfterChild As VeltaNoObject = Nothing
        Dim PreviousObjectIndex As Integer = Parent.Children.List.IndexOf(Me)
        If PreviousObjectIndex < (Parent.Children.Count - 1) Then
            InsertAfterChild = Parent.Children.List(PreviousObjectIndex + 1)
        End If

        Parent.MoveChild(NewJunction, InsertAfterChild)

        'Link the new created junction with this one
        NewJunction.BridgeConnectionPort.LinkWith(BridgeConnectionPort, "ConnectedTo")

        Return NewJunction
    End Function

    Public Sub RemoveWireForSide(ByVal Side As VeltaNoTerminalStrip.Sides)
        ' Revision-locked roots refuse connectivity edits with a warning.
        If IsObjectRevisionLocked(RootObject.ConfigurationTools, False) = RevisionLockStatuses.Locked Then
            Session.ShowMessage(RootObject.DisplayedLabel & " is revision locked.  Can't define terminal connectivity.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim StoredConnectedTo As String = GetStoredConnectedTo(Side)
        Dim GraphicalPortsToConnect As VeltaNoDictionary = PotentialPortsToConnect(Side)
        Dim ConnectedElementDict As VeltaNoDictionary = GetConnectedElement(GraphicalPortsToConnect, StoredConnectedTo)


        ' With no stored selection matching a candidate, the side is forced to the not-connected
        ' flag. With one match, the stored text becomes empty, which returns the side to automatic
        ' resolution. With several, the user picks ports to remove; for example, stored "P1,P2"
        ' with P2 picked leaves "P1". Cancelling the dialog keeps the stored value.
        Select Case True
            Case ConnectedElementDict.Count = 0
                'No element to remove from the connection
                SaveConnectedSideInformation(Nothing, Side, True)
                Exit Sub

            Case ConnectedElementDict.Count = 1
                ' If the element is at index 0, clear the list.(Width = 1)
                ConnectedElementDict.Clear()

            Case Else
                Dim SelectedPorts As List(Of VeltaNoObject)
                Dim CurrentQuery As VeltaNoExplorerQuery = Nothing
                Select Case Side
                    Case Sides.A
                        CurrentQuery = [Class].AllClassQueries()("Connected ports Side A")
                    Case Else
                        CurrentQuery = [Class].AllClassQueries()("Connected ports Side B")

                End Select
                SelectedPorts = Session.ActiveUI.ShowExplorer(Me, VeltaNoInterfaces.VeltaNoViewSetups.HOME, VeltaNoInterfaces.TreeViewSetups.EXPAND_ALL, "", CurrentQuery, True)
                If SelectedPorts Is Nothing OrElse SelectedPorts.Count = 0 Then Exit Sub
                For Each CurrentSelectedItem As VeltaNoObject In SelectedPorts
                    If ConnectedElementDict.ContainsKey(CurrentSelectedItem.ID) Then
                        ConnectedElementDict.Remove(CurrentSelectedItem.ID)
                    End If
                Next
        End Select

        SaveConnectedSideInformation(ConnectedElementDict, Side, False)
    End Sub
    ''' <summary>
    ''' Zero candidates show a warning and save nothing. One candidate is stored without asking.
    ''' Several open a selection dialog; every pick must be a current candidate, checked by ID,
    ''' otherwise a message is shown and nothing is saved. ForceDisconnect is not read.
    ''' </summary>
    Public Function WireSide(ByVal Side As VeltaNoTerminalStrip.Sides, Optional ByVal ForceDisconnect As Boolean = False) As VeltaNoDictionary
        If IsObjectRevisionLocked(RootObject.ConfigurationTools, False) = RevisionLockStatuses.Locked Then
            Session.ShowMessage(RootObject.DisplayedLabel & " is revision locked.  Can't define terminal connectivity.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Nothing
        End If
        Dim ReturnDict As New VeltaNoDictionary
        Dim CurrentSidePort As VeltaNoConnectionPort = GetSidePort(Side)
        Dim GraphicalPortsToConnectCount As Integer = PotentialPortsToConnect(Side).Count

        Dim SelectedPorts As New List(Of VeltaNoObject)

        Dim GraphicalPortsToConnect As VeltaNoDictionary = PotentialPortsToConnect(Side)
        Select Case GraphicalPortsToConnectCount
            Case 0
                Session.ShowMessage("There are no available elements to connect.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return ReturnDict

            Case 1
                'Single terminaton so connect immediately whith it.
                ReturnDict.Add(CType(PotentialPortsToConnect(Side).List(0), VeltaNoConnectionPort))

            Case Else
                Dim CurrentQuery As VeltaNoExplorerQuery = Nothing
                Select Case Side
                    Case Sides.A
                        CurrentQuery = [Class].AllClassQueries()("Potential ports Side A")
                    Case Else
                        CurrentQuery = [Class].AllClassQueries()("Potential ports Side B")
                End Select
                'Need to use potentialPortsToConnect to prepare result for assignation.
                SelectedPorts = Session.ActiveUI.ShowExplorer(Me, VeltaNoInterfaces.VeltaNoViewSetups.SELECT_FROM_SET, VeltaNoInterfaces.TreeViewSetups.EXPAND_ALL, "", CurrentQuery, True)
                If SelectedPorts Is Nothing OrElse SelectedPorts.Count = 0 Then Return ReturnDict

                For Each CurrentSelectedItem As VeltaNoObject In SelectedPorts
                    If Not GraphicalPortsToConnect.ContainsKey(CurrentSelectedItem.ID) Then
                        Session.ShowMessage(Session.Messages.GetMessage("VeltaNoTerminalJunction_WireSide"))
                        Return ReturnDict
                    End If
                    ReturnDict.Add(CurrentSelectedItem)
                Next

        End Select

        SaveConnectedSideInformation(ReturnDict, Side)

        Return ReturnDict
    End Function

    ''' <summary>
    ''' Selected port IDs are joined with commas, for example "P1,P2", or the not-connected flag is
    ''' written when ForceUnconnected is set. An empty selection stores an empty string. The side is
    ''' mapped through the strip's inversion before choosing the property, matching
    ''' GetStoredConnectedTo. The strip is notified afterwards so its views refresh.
    ''' </summary>
    Private Sub SaveConnectedSideInformation(ByVal SelectedPorts As VeltaNoDictionary, ByVal Side As VeltaNoTerminalStrip.Sides, Optional ByVal ForceUnconnected As Boolean = False)
        Dim StoredConnectedToInfo As String = ""
        If Not ForceUnconnected Then
            For Each SidePort As VeltaNoConnectionPort In SelectedPorts.List
                If StoredConnectedToInfo <> "" Then StoredConnectedToInfo &= ","
                StoredConnectedToInfo &= SidePort.ID
            Next
        Else
            StoredConnectedToInfo = cstNotConnectedFlag
        End If

        Side = GetSideBasedOnInvertedStatus(Side)
        Dim CurrentPropertyDefinition As VeltaNoPropertyDefinition = Nothing
        Select Case Side
            Case Sides.A
                CurrentPropertyDefinition = [Class]("ConnectedSideA")
            Case Else
                CurrentPropertyDefinition = [Class]("ConnectedSideB")
        End Select

        CurrentPropertyDefinition.SetValue(Me, StoredConnectedToInfo)
        If Not ParentTerminalStrip Is Nothing Then
            ParentTerminalStrip.RaiseEvent_ObjectChildrenChanged()
        End If

    End Sub

    ''' <summary>
    ''' Any non-junction caller aborts the command with a message. The confirmation is asked on each
    ''' iteration once more than one equipotential has been collected, and declining closes the user
    ''' call and stops before any bridge is made. Junctions are then chained in caller order, first
    ''' with second, second with third and so on.
    ''' </summary>
    Public Sub BridgeJunctions(ByVal RibbonItem As VeltaNoRibbonItem)
        Dim UnsortedTerminalJunctions As New VeltaNoDictionary
        For Each CurrentCaller As VeltaNoInterfaces.IVeltaNoMenuCaller In RibbonItem.CallerObjects
            Dim CurrentJunction As VeltaNoTerminalJunction = TryCast(CurrentCaller, VeltaNoTerminalJunction)
            If CurrentJunction Is Nothing Then
                Session.ShowMessage(Session.Messages.GetMessage("VeltaNoTerminalLevel_BridgeLevels"))
                Exit Sub
            Else
                UnsortedTerminalJunctions.Add(CurrentJunction)
            End If
        Next

        Dim EquipotentialsDictionary As New VeltaNoDictionary
        For Each CurrentJunction As VeltaNoTerminalJunction In UnsortedTerminalJunctions.List
            EquipotentialsDictionary.Add(CurrentJunction.GetEquipotential)
            If EquipotentialsDictionary.Count > 1 Then
                If Not Session.ShowMessage("You are about to bridge two terminals associated to different wire numbers.  Wire numbers will be merged.<br><br> Do you wish to continue?", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                    Session.CloseUserFunctionCall(RibbonItem.FunctionCall, False)
                    Exit Sub
                End If
            End If
        Next


        'Bridge junctions
        Dim LastJunction As VeltaNoTerminalJunction = Nothing
        For Each CurrentJunction As VeltaNoTerminalJunction In UnsortedTerminalJunctions.List
            If Not LastJunction Is Nothing Then
                LastJunction.BridgeWithJunction(CurrentJunction)
            End If
            LastJunction = CurrentJunction
        Next

        'Merge equipotentials
        If EquipotentialsDictionary.Count > 1 Then
            Dim FirstEquipotential As VeltaNoEquipotential = EquipotentialsDictionary.List(0)

            For Each CurrentEquipotential As VeltaNoEquipotential In EquipotentialsDictionary.List
                FirstEquipotential.MergeWith(CurrentEquipotential)
            Next
        End If
        If Not ParentTerminalStrip Is Nothing Then
            ParentTerminalStrip.RaiseEvent_ObjectChildrenChanged()
        End If
        If Not Session.ActiveUI Is Nothing Then
            Session.ActiveUI.SetRibbon()
        End If
    End Sub

    ''' <summary>
    ''' Bridges the junction with another junction of the same terminal strip.
    ''' </summary>
    Public Sub BridgeWithJunction(ByVal Junction As VeltaNoTerminalJunction)
        'Only junctions of the same terminal strip can be bridged
        If Not ParentTerminalStrip Is Junction.ParentTerminalStrip Then
            Exit Sub
        End If

        'Check if we are already indirectly bridged in order not to add a indirect bridging twice
        If Not GetBridgeFamily.ContainsKey(Junction.ID) Then
            BridgeConnectionPort.LinkWith(Junction.BridgeConnectionPort, "ConnectedTo")
        End If
    End Sub

    ''' <summary>
    ''' Removes the bridges of the selected junctions and reconnects the junctions they were bridged with.
    ''' </summary>
    Public Sub RemoveBridge()
        If Session.ActiveUI Is Nothing Then Exit Sub
        For Each CurrentItem As VeltaNoInterfaces.IVeltaNoUIItem In Session.ActiveUI.SelectedVeltaNoUIItems.InnerList
            Dim CurrentLevel As VeltaNoTerminalJunction = TryCast(CurrentItem.SourceVeltaNoObject, VeltaNoTerminalJunction)
            If CurrentLevel Is Nothing Then
                Dim CurrentTerminal As VeltaNoTerminal = TryCast(CurrentItem.SourceVeltaNoObject, VeltaNoTerminal)
                If Not CurrentTerminal Is Nothing AndAlso CurrentTerminal.Junctions.Count > 0 Then
                    CurrentLevel = TryCast(CurrentTerminal.Junctions.List.Item(0), VeltaNoTerminalJunction)
                End If
            End If
            If CurrentLevel IsNot Nothing Then
                'Get the current junction's bridge link(Can be 2)

                Dim ConnectionList As New List(Of VeltaNoBridgeConnectionPort)
                For Each ConnectedLink As VeltaNoBaseObject In CurrentLevel.BridgeConnectionPort.GetLinkedObjects(, "ConnectedTo")
                    Dim ConnectedLinkAsBridgeConnectionPort As VeltaNoBridgeConnectionPort = TryCast(ConnectedLink, VeltaNoBridgeConnectionPort)
                    If Not ConnectedLinkAsBridgeConnectionPort Is Nothing Then
                        ConnectionList.Add(ConnectedLinkAsBridgeConnectionPort)
                    End If
                Next
                For Each ConnectionPort As VeltaNoBridgeConnectionPort In ConnectionList
                    'remove all the links existing between current junction bridge and found bridged junctions.
                    Dim LocalLinkList As VeltaNoDictionary = CurrentLevel.BridgeConnectionPort.GetLinksWithObject(ConnectionPort, VeltaNoRelationalLink.LinkDirections.NONE, "ConnectedTo")
                    For Each LocalLink As VeltaNoRelationalLink In LocalLinkList.List
                        LocalLink.DeleteObject()
                    Next
                Next
                If ConnectionList.Count > 1 Then
                    Dim PreviousConnectionPort As VeltaNoBridgeConnectionPort = Nothing
                    For ObjectIndex As Integer = 0 To (ConnectionList.Count - 1)
                        Dim IterationConnectionPort As VeltaNoBridgeConnectionPort = ConnectionList.Item(ObjectIndex)
                        ' Only the final iteration links, joining the second-to-last and last
                        ' neighbours; earlier iterations just advance PreviousConnectionPort.
                        If ObjectIndex = ConnectionList.Count - 1 Then
                            If Not PreviousConnectionPort Is Nothing Then
                                PreviousConnectionPort.LinkWith(IterationConnectionPort, "ConnectedTo")
                            End If
                        End If
                        PreviousConnectionPort = IterationConnectionPort
                    Next
                End If
            End If
        Next
        If Not ParentTerminalStrip Is Nothing Then
            ParentTerminalStrip.RaiseEvent_ObjectChildrenChanged()
        End If
    End Sub

    ''' <summary>
    ''' Returns the dictionary of terminal strip containing the bridge with the current junction.
    ''' If AlreadyListedLevels is not nothing, it will be used to concatenate the bridge family with parameter.
    ''' </summary>
    Public Function GetBridgeFamily(Optional ByVal AlreadyListedLevels As VeltaNoBridgeFamily = Nothing) As VeltaNoBridgeFamily
        'Parent terminal strip must not be nothing or this method will not be called.
        Dim CashedBridgeFamily As VeltaNoBridgeFamily = ParentTerminalStrip.GetCashedBridgeFamily(Me)
        If CashedBridgeFamily Is Nothing Then
            If AlreadyListedLevels Is Nothing Then
                AlreadyListedLevels = New VeltaNoBridgeFamily
            End If
            If AlreadyListedLevels.ContainsKey(ID) Then
                Return AlreadyListedLevels
            End If
            AlreadyListedLevels.Add(Me)

            'Non bridge connections for flow through connections
            If FlowThrough Then
                Dim PortEquipotential As VeltaNoEquipotential = Nothing
                ' Side 1's net is preferred; side 2 is only consulted when side 1 has no
                ' connection point or no net there.
                If Not ConnectionPort1.LinkedConnectionPoint Is Nothing Then
                    PortEquipotential = ConnectionPort1.LinkedConnectionPoint.AssociatedNet
                End If
                If PortEquipotential Is Nothing AndAlso Not ConnectionPort2.LinkedConnectionPoint Is Nothing Then
                    PortEquipotential = ConnectionPort2.LinkedConnectionPoint.AssociatedNet
                End If
                If Not PortEquipotential Is Nothing AndAlso Not ParentTerminalStrip Is Nothing Then
                    For Each CurrentJunction As VeltaNoTerminalJunction In ParentTerminalStrip.ChildrenJunctions.List
                        ' The two empty cases skip junctions without a first port or without a
                        ' connection point, since an earlier matching Case ends the Select without
                        ' adding anything.
                        Select Case True
                            Case CurrentJunction.ConnectionPort1 Is Nothing
                            Case CurrentJunction.ConnectionPort1.LinkedConnectionPoint Is Nothing
                            Case CurrentJunction.ConnectionPort1.LinkedConnectionPoint.GetConnectedNets().ContainsKey(PortEquipotential.ID)
                                AlreadyListedLevels.Add(CurrentJunction)
                        End Select
                    Next
                End If
            End If


            For Each CurrentJunction As VeltaNoTerminalJunction In BridgedWith.List
                AlreadyListedLevels = CurrentJunction.GetBridgeFamily(AlreadyListedLevels)
            Next

            ParentTerminalStrip.CashBridgeFamily(AlreadyListedLevels)
            Return AlreadyListedLevels
        End If
        Return CashedBridgeFamily
    End Function

    ''' <summary>
    ''' Clears only the bridge-partner cache; the strip's cached families are not touched here.
    ''' </summary>
    Public Sub ResetBridgedWith()
        _CashedBridgedWith = Nothing
    End Sub
#End Region

#Region "Direct Access class related method"
    ''' <summary>
    ''' The work ID shown for a junction is that of its parent work object. Query evaluation records
    ''' that object as an intermediary so dependency tracking includes it.
    ''' </summary>
    Public Overrides Function GetWorkIDValue(Optional ByVal FromQuery As Boolean = False) As String
        'Get parent location work ID value
        Dim ReturnValue As String = ""
        If Not ParentWorkObject Is Nothing AndAlso Not ParentWorkObject.WorkIDProperty Is Nothing Then
            ReturnValue = ParentWorkObject.WorkIDProperty.GetValue(ParentWorkObject)
            If FromQuery Then QueryIntermediaryObjects.Add(ParentWorkObject)
        End If

        Return ReturnValue
    End Function

    Private Function GetJunctionIndex() As String
        Return JunctionIndex
    End Function

    ''' <summary>
    ''' True only when the direct parent is a terminal.
    ''' </summary>
    Private Function IsAssignedToTerminal() As Boolean
        If ParentTerminal Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' A junction with no graphical blocks and no bridge uses its directly linked equipotential.
    ''' Otherwise the connection group of the first connection at side 1's connection point is
    ''' searched for an equipotential. A flow-through junction then tries side 2 the same way. The
    ''' result is Nothing when neither applies.
    ''' </summary>
    Public Function GetEquipotential() As VeltaNoEquipotential
        Dim ReturnEquipotential As VeltaNoEquipotential = Nothing

        Select Case True
            Case LinkedWorkBlocks.Count = 0 And Not IsBridged
                ReturnEquipotential = LinkedEquipotential
            Case Not ConnectionPort1.LinkedConnectionPoint Is Nothing
                ' Only the first connected connection is examined, because Exit For leaves after
                ' the first pair; its whole connection group is then scanned.
                For Each ConnectedConnectionPointPair As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In ConnectionPort1.LinkedConnectionPoint.GetConnectedConnections(False)
                    Dim ResultConnectionGroup As VeltaNoConnectionGroup = VeltaNoConnectionGroup.GetConnectionGroup(ConnectedConnectionPointPair.Value)
                    For Each CurrentConsolidatedConnection As VeltaNoConnection In ResultConnectionGroup.Connections
                        If Not CurrentConsolidatedConnection.AssociatedEquipotential Is Nothing Then
                            ReturnEquipotential = CurrentConsolidatedConnection.AssociatedEquipotential
                            Exit For
                        End If
                    Next
                    Exit For
                Next
                If FlowThrough AndAlso ReturnEquipotential Is Nothing AndAlso Not ConnectionPort2 Is Nothing AndAlso Not ConnectionPort2.LinkedConnectionPoint Is Nothing Then
                    For Each ConnectedConnectionPointPair As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In ConnectionPort2.LinkedConnectionPoint.GetConnectedConnections(False)
                        Dim ResultConnectionGroup As VeltaNoConnectionGroup = VeltaNoConnectionGroup.GetConnectionGroup(ConnectedConnectionPointPair.Value)
                        For Each CurrentConsolidatedConnection As VeltaNoConnection In ResultConnectionGroup.Connections
                            If Not CurrentConsolidatedConnection.AssociatedEquipotential Is Nothing Then
                                ReturnEquipotential = CurrentConsolidatedConnection.AssociatedEquipotential
                                Exit For
                            End If
                        Next
                        Exit For
                    Next
                End If
        End Select

        Return ReturnEquipotential
    End Function

    '''<summary>
    ''' Retrieves the equipotential at terminal junction level thanks to the linked elements.
    ''' </summary>
    Public Function GetEquipotentialThroughConnections() As VeltaNoEquipotential
        ' For each graphical block, the connection points stacked at the same position as its own
        ' points are taken from the top-level graphical object's position list. The first
        ' equipotential found on any connection grouped with them is returned, and Nothing when
        ' none is found.
        Dim CurrentEquipotential As VeltaNoEquipotential = Nothing
        For Each GraphicalJunction As VeltaNoWorkBlock In LinkedWorkBlocks.List
            For Each CurrentJunctionConnectionPoint As VeltaNoConnectionPoint In GraphicalJunction.ConnectionPoints.List
                If GraphicalJunction.TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(CurrentJunctionConnectionPoint.Index(GraphicalJunction.TopLevelParentGraphicalElement)) Then
                    Dim ConnectedPorts As VeltaNoDictionary = GraphicalJunction.TopLevelParentGraphicalObject.ConnectionPointPositionList.Item(CurrentJunctionConnectionPoint.Index(GraphicalJunction.TopLevelParentGraphicalElement))
                    For Each ConnectedConnectionPoint As VeltaNoConnectionPoint In ConnectedPorts.List
                        Dim FirstConnectedConnection As VeltaNoConnection = TryCast(ConnectedConnectionPoint.Parent, VeltaNoConnection)
                        If Not FirstConnectedConnection Is Nothing Then
                            For Each CurrentConnection As VeltaNoConnection In ConnectedConnectionPoint.GetGroupedConnections(ConnectedPorts)
                                Dim NewEquipotential As VeltaNoEquipotential = CurrentConnection.AssociatedEquipotential
                                If Not NewEquipotential Is Nothing Then
                                    CurrentEquipotential = NewEquipotential
                                    Return CurrentEquipotential
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Guards against revisiting a junction by ID, in which case Nothing is returned. Only the
    ''' direct family members are asked through GetEquipotentialThroughConnections; this method does
    ''' not recurse into them.
    ''' </summary>
    Public Function GetEquipotentialThroughBridge(Optional ByVal ProcessedJunctions As VeltaNoDictionary = Nothing) As VeltaNoEquipotential
        Dim CurrentEquipotential As VeltaNoEquipotential = Nothing

        If ProcessedJunctions Is Nothing Then
            ProcessedJunctions = New VeltaNoDictionary
        End If

        If ProcessedJunctions.ContainsKey(ID) Then
            Exit Function
        End If
        ProcessedJunctions.Add(Me)
        If IsBridged Then
            For Each BridgedConnection As VeltaNoTerminalJunction In GetBridgedWith()
                CurrentEquipotential = BridgedConnection.GetEquipotentialThroughConnections()
                If Not CurrentEquipotential Is Nothing Then
                    Return CurrentEquipotential
                End If
            Next
        End If
        Return CurrentEquipotential
    End Function

    ''' <summary>
    ''' Does nothing when the junction already belongs to that strip; otherwise the strip adopts it
    ''' as a child.
    ''' </summary>
    Public Sub AssignToTerminalStrip(ByVal TerminalStrip As VeltaNoTerminalStrip)
        If ParentTerminalStrip Is TerminalStrip Then
            Exit Sub
        End If
        TerminalStrip.AddAsChild(Me)
    End Sub
#End Region

#Region "Delete"
    ''' <summary>
    ''' Parent terminal and strip are captured first because the base delete detaches the junction.
    ''' When it is in a strip and not being cut, the clipboard is cleared. The junction is cut once
    ''' for each linked distribution-block junction, and the clipboard is then pasted back into the
    ''' strip before the real delete. Afterwards an emptied terminal is removed and its strip's
    ''' caches are reset.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        Dim ParentLocal As VeltaNoTerminal = ParentTerminal
        Dim ParentTerminalStripLocal As VeltaNoTerminalStrip = ParentTerminalStrip
        'Handle delete existing distribution block situation.  If the junction belong to a terminal strip(Distribution block)
        If Not DeleteFromCutOperation AndAlso Not ParentTerminalStrip Is Nothing Then
            Session.ClipBoard.Clear()
            'Remove associated distribution blocks
            For Each LinkedWorkBlock As VeltaNoWorkBlock In LinkedWorkBlocks.List
                Dim ConnectedWorkBlockAsGraphicalJunction As VeltaNoGraphicalTerminalJunction = TryCast(LinkedWorkBlock, VeltaNoGraphicalTerminalJunction)
                If Not ConnectedWorkBlockAsGraphicalJunction Is Nothing AndAlso ConnectedWorkBlockAsGraphicalJunction.DistributionBlockJunction Then
                    Cut(False, True, False)
                End If
            Next

            ParentTerminalStrip.Paste(False, False, True)
        End If
        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)


        If Not ParentLocal Is Nothing AndAlso ParentLocal.IsValid Then
            If ParentLocal.Junctions.Count = 0 Then ParentLocal.DeleteTerminalAfterLastJunctionDeleted()
            'Parent terminal strip may have been changed due to the fact that the last attribute assigned to the terminal is this junction
            'and it was deleted from the terminal.
            If Not ParentLocal.ParentTerminalStrip Is Nothing Then
                ParentLocal.ParentTerminalStrip.ResetCashedValues(True)
            End If
        End If
    End Sub
#End Region

#Region "Graphical lug/Graphical junction management"

    ''' <summary>
    ''' The only candidate is this junction. When compatible, the graphical group is linked to it
    ''' with "Represents" and this junction is returned; otherwise Nothing.
    ''' </summary>
    Public Overrides Function LinkWithCompatibleConnectionPortGroup(ByVal ConnectionPointGroupToLinkWith As VeltaNoConnectionPointGroup) As VeltaNoConnectionPortGroup
        Dim GraphicalObjects As New List(Of VeltaNoConnectionPortGroup)

        If IsCompatibleWith(ConnectionPointGroupToLinkWith) Then
            GraphicalObjects.Add(Me)
        End If

        Dim FirstResultObject As VeltaNoConnectionPortGroup = Nothing
        If GraphicalObjects.Count > 0 Then
            FirstResultObject = GraphicalObjects.Item(0)
            ConnectionPointGroupToLinkWith.LinkWith(FirstResultObject, "Represents")
        End If

        'Return first resulting object
        Return FirstResultObject
    End Function

    Public Overrides Function IsCompatibleWith(ByVal ConnectionPointGroup As VeltaNoConnectionPointGroup) As Boolean
        ' Any graphical group whose class derives from "Junction" is accepted.
        If ConnectionPointGroup.Class.IsSubClassOf("Junction") Then Return True
        Return False
    End Function

    Public Overrides Function GetSecondaryPasteParent(ByVal PrimaryPasteParent As ElviNo.VeltaNoObject) As ElviNo.VeltaNoObject
        ' During paste the parent terminal is offered as a second target, but only when it belongs
        ' to the same root object as this junction.
        If Not ParentTerminal Is Nothing AndAlso ParentTerminal.RootObject Is RootObject Then
            Return ParentTerminal
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' When the base class reports a changed property definition, the matching cached definition is
    ''' cleared so the next read fetches the new value. This covers ConnectedSideA, ConnectedSideB
    ''' and Label only.
    ''' </summary>
    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As ElviNo.VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        If ReferencePropertyDefinition Is _CashedConnectedSideAPropertyDefinition Then
            _CashedConnectedSideAPropertyDefinition = Nothing
        End If
        If ReferencePropertyDefinition Is _CashedConnectedSideBPropertyDefinition Then
            _CashedConnectedSideBPropertyDefinition = Nothing
        End If
        If ReferencePropertyDefinition Is _CashedLabelPropertyDefinition Then
            _CashedLabelPropertyDefinition = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A flow-through junction returns the first connection found at any grouped port of any bridge
    ''' family member, the bridge port included. Otherwise only the given port is checked. Errors
    ''' and the no-connection case return Nothing.
    ''' </summary>
    Public Function GetFirstConnectedConnection(ByVal CurrentPort As VeltaNoConnectionPort) As VeltaNoConnection
        Try
            Select Case FlowThrough
                Case True
                    For Each ParentJunctionLevel As VeltaNoTerminalJunction In GetBridgeFamily.List
                        For Each ConnectionPort As VeltaNoConnectionPort In ParentJunctionLevel.GroupedConnectionPorts.List
                            If Not ConnectionPort.LinkedConnectionPoint Is Nothing Then
                                Dim UnsortedConnectedConnections As Dictionary(Of VeltaNoConnectionPoint, VeltaNoConnection) = ConnectionPort.LinkedConnectionPoint.GetConnectedConnections(False)
                                If UnsortedConnectedConnections.Count > 0 Then
                                    For Each NewConnection As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In UnsortedConnectedConnections
                                        'Retrieve the first available connection
                                        Return NewConnection.Value
                                    Next
                                End If
                            End If
                        Next
                    Next
                Case False
                    If Not CurrentPort.LinkedConnectionPoint Is Nothing Then
                        For Each NewConnection As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In CurrentPort.LinkedConnectionPoint.GetConnectedConnections(False)
                            'Retrieve the first available connection
                            Return NewConnection.Value
                        Next
                    End If
            End Select
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    '''<summary>
    ''' Returns a dictionary of connection.
    ''' Updates the TrueConnectedPort dictionary with basic connection points.(connection port on a graphical junction side).
    ''' </summary>
    Public Function GetConnectionsConnectedToTruePorts(ByVal CurrentPort As VeltaNoConnectionPort, ByRef TrueConnectedPorts As VeltaNoDictionary) As VeltaNoDictionary
        ' TrueConnectedPorts is created when Nothing and receives the port once per connection
        ' found. A flow-through junction scans every grouped port of its bridge family and returns
        ' all connections. Otherwise only the first connection of the given port is taken. An
        ' exception gives a new empty dictionary, leaving whatever TrueConnectedPorts gathered so
        ' far.
        Dim ReturnValue As New VeltaNoDictionary
        If TrueConnectedPorts Is Nothing Then
            TrueConnectedPorts = New VeltaNoDictionary
        End If
        Try
            Select Case FlowThrough
                Case True
                    For Each ParentJunctionLevel As VeltaNoTerminalJunction In GetBridgeFamily.List
                        For Each ConnectionPort As VeltaNoConnectionPort In ParentJunctionLevel.GroupedConnectionPorts.List
                            If Not ConnectionPort.LinkedConnectionPoint Is Nothing Then
                                Dim UnsortedConnectedConnections As Dictionary(Of VeltaNoConnectionPoint, VeltaNoConnection) = ConnectionPort.LinkedConnectionPoint.GetConnectedConnections(False)
                                If UnsortedConnectedConnections.Count > 0 Then
                                    For Each ResultConnection As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In UnsortedConnectedConnections
                                        TrueConnectedPorts.Add(ConnectionPort)
                                        ReturnValue.Add(ResultConnection.Value)
                                    Next
                                End If
                            End If
                        Next
                    Next
                Case False
                    If Not CurrentPort.LinkedConnectionPoint Is Nothing Then
                        For Each ResultConnection As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In CurrentPort.LinkedConnectionPoint.GetConnectedConnections(False)
                            TrueConnectedPorts.Add(CurrentPort)
                            ReturnValue.Add(ResultConnection.Value)
                            'Retrieve the first available connection
                            Exit For
                        Next
                    End If
            End Select
            Return ReturnValue
        Catch ex As Exception
        End Try
        Return New VeltaNoDictionary
    End Function

    ''' <summary>
    ''' Fixes the stored value for side A then side B from current results. With connected [P1] and
    ''' available [P1], P1 is stored. With connected [] and available [P2, P3], P2 is stored. With
    ''' nothing in either, the not-connected flag is stored. With connected [P1] and available [],
    ''' P1 is stored. With connected [P1] and available [P2], nothing is written.
    ''' </summary>
    Public Sub ResolveConnectedTo()
        Try
            Dim CurrentSide As VeltaNoTerminalStrip.Sides = Sides.A
            Do While True
                'Get connectedTo values for both sides
                Dim ConnectedTo As List(Of VeltaNoObject) = GetConnectedTo(CurrentSide)
                ' The fifth argument asks for unsorted candidates, so "first available" follows
                ' schematic order rather than alphabetical order.
                Dim ConnectedToAvailable As List(Of VeltaNoObject) = GetAvailableConnectedTo(CurrentSide, , , , True)
                Select Case True
                    Case ConnectedTo.Count <> 1 OrElse (ConnectedToAvailable.Count = 1 AndAlso ConnectedTo(0) Is ConnectedToAvailable(0))
                        Dim NewDictionary As New VeltaNoDictionary
                        If ConnectedToAvailable.Count > 0 Then
                            NewDictionary.Add(ConnectedToAvailable(0))
                            SaveConnectedSideInformation(NewDictionary, CurrentSide)
                        Else
                            SaveConnectedSideInformation(NewDictionary, CurrentSide, True)
                        End If
                    Case ConnectedToAvailable.Count = 0
                        Dim NewDictionary As New VeltaNoDictionary
                        NewDictionary.Add(ConnectedTo(0))
                        SaveConnectedSideInformation(NewDictionary, CurrentSide)
                End Select

                If CurrentSide = Sides.A Then
                    CurrentSide = Sides.B
                Else
                    Exit Do
                End If
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies the junction's FlowThrough value onto every connection point group of linked
    ''' graphical junctions, keeping the drawing consistent with the model.
    ''' </summary>
    Private Sub UpdateFlowThroughOnLinkedGraphicalBlocks()
        For Each LinkedWorkBlock As VeltaNoWorkBlock In LinkedWorkBlocks.List
            Dim LinkedGraphicalJunction As VeltaNoGraphicalTerminalJunction = TryCast(LinkedWorkBlock, VeltaNoGraphicalTerminalJunction)
            If Not LinkedGraphicalJunction Is Nothing Then
                For Each ConnectionPointGroupLocal As VeltaNoConnectionPointGroup In LinkedGraphicalJunction.ConnectionPointGroups.List
                    ConnectionPointGroupLocal.FlowThrough = FlowThrough
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Outside a strip, or on a non-inverted strip, the side is unchanged; on an inverted strip A
    ''' and B are swapped.
    ''' </summary>
    Private Function GetSideBasedOnInvertedStatus(ByVal Side As VeltaNoTerminalStrip.Sides) As VeltaNoTerminalStrip.Sides
        If ParentTerminalStrip Is Nothing Then Return Side
        If ParentTerminalStrip.InvertSides Then
            Select Case Side
                Case Sides.A
                    Side = Sides.B
                Case Else
                    Side = Sides.A
            End Select
        End If
        Return Side
    End Function
    ''' <summary>
    ''' Creates the shared cache entry on first use, so GetConnectedTo never sees a missing key.
    ''' </summary>
    Public Function GetOrCreateCashedConnectedToForJunction() As VeltaNoConnectedToCash
        If Not CashedJunctionsConnectedTo.ContainsKey(Me) Then
            CashedJunctionsConnectedTo.Add(Me, New VeltaNoConnectedToCash())
        End If
        Return CashedJunctionsConnectedTo(Me)
    End Function
#End Region

    ''' <summary>
    ''' Only UseExtendedLabel is forwarded; the parent and separator arguments do not change the
    ''' text.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabelV2(Optional ByVal DisplayedParent As VeltaNoObject = Nothing, Optional ByVal UseExtendedLabel As Boolean = True, Optional ByVal Separator As String = "-") As String
        Get
            Return DisplayedLabel(UseExtendedLabel)
        End Get
    End Property

    ''' <summary>
    ''' First-level label is the plain number without the strip prefix.
    ''' </summary>
    Public Overrides Function GetFirstLevelDisplayedLabel() As String
        Return DisplayedLabel(False)
    End Function

    ''' <summary>
    ''' Deleting a junction changes numbering and bridge families across the strip, so the whole
    ''' strip cache is reset.
    ''' </summary>
    Public Overrides Sub RaiseEvent_ObjectDeleted(ByVal ParentObject As ElviNo.VeltaNoObject)
        MyBase.RaiseEvent_ObjectDeleted(ParentObject)
        If Not ParentTerminalStrip Is Nothing Then
            ParentTerminalStrip.ResetCashedValues(True)
        End If
    End Sub

    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)
        If Not ValueHolder Is Nothing Then
            ' A FlowThrough change is pushed to linked graphical junctions so both stay in step.
            If ValueHolder.Name = "Flow Through" Then
                UpdateFlowThroughOnLinkedGraphicalBlocks()
            End If

            If ValueHolder.Name = "ConnectedSideA" Or ValueHolder.Name = "ConnectedSideB" Then
                'We reset the cashed value.  Absolutely necessary for terminal compiled connectivity
                ResetCashedValues(False)
            End If


            'Work ID changes are raised at terminal level so that the terminal is displayed accurately.
            Dim CurrentProperty As VeltaNoProperty = TryCast(ValueHolder, VeltaNoProperty)
            ' The terminal's display is built from its junctions, so a work ID change on a
            ' junction is re-raised on the terminal.
            If Not CurrentProperty Is Nothing AndAlso Not CurrentProperty.Definition Is Nothing AndAlso CurrentProperty.Definition Is WorkIDProperty Then
                If Not ParentTerminal Is Nothing Then
                    ParentTerminal.RaiseEvent_ObjectValueChanged()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rewrites stored side strings after objects are copied or mapped. For each comma piece, any
    ''' mapped old port whose ID contains it causes that piece to be replaced, everywhere in the
    ''' string, by the new port's ID. For example, "P1,P2" with P1 mapped to Q1 becomes "Q1,P2". A
    ''' side is written back only when its text changed, and errors are swallowed.
    ''' </summary>
    Public Sub ReplaceConnectivityInformation(ByVal MappedObjects As Dictionary(Of VeltaNoWorkObject, VeltaNoWorkObject))
        Try
            Dim CurrentSide As VeltaNoTerminalStrip.Sides = Sides.A
            Do While True
                Dim OriginalValue As String = ""
                Select Case CurrentSide
                    Case Sides.A
                        OriginalValue = ConnectedSideA
                    Case Else
                        OriginalValue = ConnectedSideB
                End Select
                Dim NewValue As String = OriginalValue
                Dim SavedValues() As String = OriginalValue.Split(","c)
                For Each SavedValue As String In SavedValues
                    For Each MappedPair As KeyValuePair(Of VeltaNoWorkObject, VeltaNoWorkObject) In MappedObjects
                        Dim OldPort As VeltaNoConnectionPort = TryCast(MappedPair.Key, VeltaNoConnectionPort)
                        If Not OldPort Is Nothing Then
                            If SavedValue.Trim <> "" AndAlso OldPort.ID.Contains(SavedValue) Then
                                Dim NewPort As VeltaNoConnectionPort = TryCast(MappedPair.Value, VeltaNoConnectionPort)
                                If Not NewPort Is Nothing Then
                                    NewValue = NewValue.Replace(SavedValue, NewPort.ID)
                                End If
                            End If
                        End If
                    Next
                Next

                If NewValue <> OriginalValue Then
                    Select Case CurrentSide
                        Case Sides.A
                            ConnectedSideA = NewValue
                        Case Else
                            ConnectedSideB = NewValue
                    End Select
                End If

                If CurrentSide = Sides.A Then
                    CurrentSide = Sides.B
                Else
                    Exit Do
                End If
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Zero-based position among the terminal's junctions. It also returns 0 when there is no
    ''' terminal or the junction is not listed, so 0 alone does not prove the junction is the first
    ''' level.
    ''' </summary>
    Public Function GetLevel() As Integer
        If ParentTerminal Is Nothing Then Return 0
        If ParentTerminal.Junctions.ContainsKey(ID) Then
            Return ParentTerminal.Junctions.List.IndexOf(Me)
        End If
        Return 0
    End Function
End Class
