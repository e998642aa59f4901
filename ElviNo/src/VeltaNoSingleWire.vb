Partial Public Class VeltaNoSingleWire
    Inherits VeltaNoNetBranch
    Implements VeltaNoInterfaces.IVeltaNoRoutableElement
    Implements VeltaNoInterfaces.IVeltaNoSubRoutedElement
    Implements VeltaNoInterfaces.IVeltaNoBasicWire

#Region "Constructors"
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Create a new wire
    ''' </summary>
    ''' <param name="ParentNet">Parent Equipotential object</param>
    ''' <param name="ClassName">Name of the classname of the wire in the format className*subClassName</param>
    Public Sub New(ByVal ParentNet As VeltaNoEquipotential, _
                   Optional ByVal ClassName As String = "Single wire", _
                   Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing, _
                   Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False)

        ' True is passed as the base's FromDerivedClass so the base does not announce the child;
        ' this constructor raises ObjectChildAdded itself, once, below.
        MyBase.New(ParentNet, ClassName, ReferenceWorkBlock, IsSystem, [ReadOnly], True)

        ' A failed base creation leaves a half-built object, so the parent is never told about it.
        If CreationError = True Then Exit Sub

        ' A derived class passes FromDerivedClass = True and raises the event itself, so the
        ' parent is told only once, after the most derived constructor has run.
        If FromDerivedClass = False Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub
#End Region

#Region "Routing properties"

    Private _CashedRoutedThrough As VeltaNoDictionary = Nothing
    Public ReadOnly Property RoutedThrough(ByVal Exclusive As Boolean) As VeltaNoDictionary
        Get
            ' Only harness branches linked FROM this wire under "RoutedThrough" are kept; other
            ' linked objects are skipped.
            If _CashedRoutedThrough Is Nothing Then
                _CashedRoutedThrough = New VeltaNoDictionary
                For Each Obj As VeltaNoObject In LinkedObjects(VeltaNoRelationalLink.LinkDirections.FROM, "RoutedThrough").List
                    Dim NewSegment As VeltaNoHarnessBranch = TryCast(Obj, VeltaNoHarnessBranch)
                    If NewSegment IsNot Nothing Then
                        _CashedRoutedThrough.Add(NewSegment, "")
                    End If
                Next
            End If

            Return _CashedRoutedThrough
        End Get
    End Property

    ''' <summary>
    ''' Return the routed through connections
    ''' </summary>
    Private _CashedRoutedThroughConnections As VeltaNoDictionary

    Public ReadOnly Property RoutedThroughConnections() As VeltaNoDictionary
        Get
            If _CashedRoutedThroughConnections Is Nothing Then
                _CashedRoutedThroughConnections = New VeltaNoDictionary

                ' An unrouted wire, or one without exactly two extremity points, caches an empty
                ' dictionary, and that result stays until ResetCashedValues clears it.
                If RoutedThrough(True).Count > 0 Then
                    If HarnessExtremityConnectionPoints.Count = 2 Then
                        Dim LocalPoint As VeltaNoConnectionPoint = TryCast(HarnessExtremityConnectionPoints.List(0), VeltaNoConnectionPoint)
                        Dim TargetPoint As VeltaNoConnectionPoint = TryCast(HarnessExtremityConnectionPoints.List(1), VeltaNoConnectionPoint)
                        If LocalPoint IsNot Nothing AndAlso TargetPoint IsNot Nothing Then
                            ' The cache is passed as the fifth argument, so whatever the route
                            ' call places there becomes the cached connections;
                            ' RouteThroughHarness passes its dictionary in the fourth position
                            ' instead.
                            LocalPoint.GetGroupedConnectionsHarnessRoute(TargetPoint, Nothing, Nothing, Nothing, _CashedRoutedThroughConnections)
                        End If
                    End If
                End If
            End If

            Return _CashedRoutedThroughConnections
        End Get
    End Property

    ''' <summary>
    ''' Returns the directly connected points through the wire
    ''' </summary>
    ''' <remarks>That is, no splices included and terminal strips
    ''' considered as a solid object</remarks>
    Public ReadOnly Property HarnessExtremityConnectionPoints() As VeltaNoDictionary
        Get
            ' Not cached: every access rescans the ports and harnesses, so callers that read it
            ' several times repeat the scan.
            HarnessExtremityConnectionPoints = New VeltaNoDictionary 'Start by initialising the return value
            Dim LinkedPorts As VeltaNoDictionary = Me.ConnectedPorts
            ' Only a wire with exactly two connected ports can have extremity points; any other
            ' count returns an empty dictionary.
            If LinkedPorts.Count = 2 Then
                'Scan the linked connection points for the current group
                Dim TargetPoints As New VeltaNoDictionary
                ' Port 0 is the source side after flipping. Its points are added first on a match,
                ' so List(0) is always the source-side point and List(1) the destination-side
                ' point.
                Dim Element As VeltaNoWorkObject = TryCast(LinkedPorts.List(0), VeltaNoWorkObject)
                If Element IsNot Nothing Then
                    For Each ConPT As VeltaNoConnectionPoint In VeltaNoHarness.GetConnectedHarnessConnectionPoints(Element).List
                        TargetPoints.Add(ConPT, "")
                    Next
                End If
                Dim LocalPoints As New VeltaNoDictionary
                Element = TryCast(LinkedPorts.List(1), VeltaNoWorkObject)
                If Element IsNot Nothing Then
                    For Each ConPT As VeltaNoConnectionPoint In VeltaNoHarness.GetConnectedHarnessConnectionPoints(Element).List
                        LocalPoints.Add(ConPT, "")
                    Next
                End If

                ' The first source/destination pair found in the same harness wins and is returned
                ' at once; if none share a harness the result is empty.
                For Each LocCon As VeltaNoConnectionPoint In TargetPoints.List
                    If LocCon.ParentConnectionObject IsNot Nothing AndAlso LocCon.ParentConnectionObject.AssociatedEquipotential IsNot Nothing Then
                        Dim LocalHRN As VeltaNoHarness = TryCast(LocCon.ParentConnectionObject.AssociatedEquipotential, VeltaNoHarness)
                        If LocalHRN IsNot Nothing Then
                            For Each TargetPoint As VeltaNoConnectionPoint In LocalPoints.List
                                If TargetPoint.ParentConnectionObject IsNot Nothing AndAlso TargetPoint.ParentConnectionObject.AssociatedEquipotential IsNot Nothing Then
                                    Dim TargetNetwork As VeltaNoHarness = TryCast(TargetPoint.ParentConnectionObject.AssociatedEquipotential, VeltaNoHarness)
                                    ' A point reached from both ends is never paired with itself.
                                    If LocCon IsNot TargetPoint AndAlso LocalHRN Is TargetNetwork Then
                                        HarnessExtremityConnectionPoints.Add(LocCon, "")
                                        HarnessExtremityConnectionPoints.Add(TargetPoint, "")
                                        Return HarnessExtremityConnectionPoints
                                    End If
                                End If
                            Next TargetPoint
                        End If
                    End If
                Next
            End If

            Return HarnessExtremityConnectionPoints
        End Get
    End Property

    ''' <summary>
    ''' Collects all objects associated with the current instance 
    ''' We must return both the base objects and the routed through connections
    ''' </summary>
    Public Overrides ReadOnly Property NavigationObjects As VeltaNoDictionary
        Get
            NavigationObjects = MyBase.NavigationObjects
            ' Routed through connections
            For Each Connection As VeltaNoConnection In RoutedThroughConnections.List
                NavigationObjects.Add(Connection, "")
            Next
        End Get
    End Property

    ''' <summary>
    ''' Return the calculated length
    ''' </summary>
    Private _CashedDerivedLength As Integer = -1

    ''' <summary>
    ''' -1 means not computed, because 0 is a valid length for an unrouted wire.
    ''' </summary>
    Public ReadOnly Property DerivedLength() As Integer
        Get
            If _CashedDerivedLength < 0 Then
                _CashedDerivedLength = 0
                For Each Branch As VeltaNoHarnessBranch In RoutedThrough(True).List
                    ' Each branch adjusts its length against this wire's routed connections; for
                    ' example, branches giving 120 and 80 produce 200.
                    _CashedDerivedLength += Branch.GetAdjustedLength(Me.RoutedThroughConnections)
                Next
            End If
            Return _CashedDerivedLength
        End Get
    End Property

    ''' <summary>
    ''' Returns True if network is routed
    ''' </summary>
    Public ReadOnly Property IsRouted() As Boolean
        Get
            If RoutedThrough(True).Count > 0 Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Returns True if there is a splice in the connected ports
    ''' </summary>
    Private _CashedConnectedToSplice As Boolean
    ''' <summary>
    ''' A separate flag is needed because False is a valid cached answer; resetting only this flag
    ''' forces a rescan.
    ''' </summary>
    Private _ConnectedToSpliceCashed As Boolean = False
    Private ReadOnly Property ConnectedToSplice() As Boolean
        Get
            If _ConnectedToSpliceCashed = False Then
                _CashedConnectedToSplice = False
                For Each RawPort As VeltaNoConnectionPort In GetRawConnectedPorts()
                    If RawPort.ParentSplice IsNot Nothing Then
                        _CashedConnectedToSplice = True
                        Exit For
                    End If
                Next
                _ConnectedToSpliceCashed = True
            End If
            Return _CashedConnectedToSplice
        End Get
    End Property

    Private _CashedFlipped As Boolean
    Private _CashedFlippedPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    ''' <summary>
    ''' Return True if the datalogic is flipped
    ''' </summary>
    Public Property Flipped As Boolean
        Get
            ' Read once and cached. The setter clears the definition so the next read reloads the
            ' stored value.
            If _CashedFlippedPropertyDefinition Is Nothing Then
                _CashedFlippedPropertyDefinition = Me.Class.Item("Flipped")
                Dim Value As String = ""
                If _CashedFlippedPropertyDefinition IsNot Nothing Then Value = _CashedFlippedPropertyDefinition.GetValue(Me)
                ' Any stored value other than cstVeltaNoTRUE, including an empty one, reads as not
                ' flipped.
                If Value = VeltaNoObject.cstVeltaNoTRUE Then
                    _CashedFlipped = True
                Else
                    _CashedFlipped = False
                End If
            End If
            Return _CashedFlipped
        End Get
        Set(ByVal value As Boolean)
            ' Writing the same value is skipped, so no property write happens.
            If Flipped = value Then Exit Property
            ' _CashedFlipped is not updated here; clearing the definition afterwards is what makes
            ' the next Get read the new value.
            _CashedFlippedPropertyDefinition = Me.Class.Item("Flipped")
            Select Case True
                ' A class without a Flipped property makes the setter do nothing.
                Case _CashedFlippedPropertyDefinition Is Nothing
                    Exit Property

                Case value = True
                    _CashedFlippedPropertyDefinition.SetValue(Me, cstVeltaNoTRUE)

                Case Else
                    _CashedFlippedPropertyDefinition.SetValue(Me, cstVeltaNoFALSE)

            End Select
            'Dont waste resource
            _CashedFlippedPropertyDefinition = Nothing
        End Set
    End Property
#End Region


#Region "Query properties"
    ''' <summary>
    ''' Holds two entries only when both sides resolve to a port.
    ''' </summary>
    Public ReadOnly Property ConnectedPorts As VeltaNoDictionary
        Get
            ConnectedPorts = New VeltaNoDictionary
            For Each Connection As VeltaNoConnectionPort In GetAdjustedConnectedPorts()
                ConnectedPorts.Add(Connection, "")
            Next
        End Get
    End Property

    Public Overrides ReadOnly Property ID As String
        Get
            Return MyBase.ID
        End Get
    End Property
#End Region


#Region "Query functions"
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Select Case BaseQuery
            ' The labels are upper-cased, so BaseQuery must arrive upper-case to match; anything
            ' else is passed to the base class.
            Case "GetConnectedPorts".ToUpper
                QueryResult.ResultList = GetRawConnectedPorts()

            Case "GetSourceConnectedPort".ToUpper
                QueryResult.ResultList = GetPortForSide(Sides.Source)

            Case "GetDestinationConnectedPort".ToUpper
                QueryResult.ResultList = Me.GetPortForSide(Sides.Destination)

            Case "GetSourceConnectedLabel".ToUpper
                QueryResult.Result = GetConnectedLabelForSide(Sides.Source)

            Case "GetDestinationConnectedLabel".ToUpper
                QueryResult.Result = Me.GetConnectedLabelForSide(Sides.Destination)

            Case "GetRoutedThroughBranches".ToUpper
                QueryResult.ResultList = GetRoutedThroughBranches()

            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select

        Return QueryResult
    End Function

    ''' <summary>
    ''' Source is added before destination. HarnessExtremityConnectionPoints depends on this order,
    ''' and each side adds zero or one port.
    ''' </summary>
    Private Function GetAdjustedConnectedPorts() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)
        ReturnList.AddRange(GetPortForSide(Sides.Source))
        ReturnList.AddRange(GetPortForSide(Sides.Destination))
        Return ReturnList
    End Function

    Private Function GetRoutedThroughBranches() As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)

        For Each Branch As VeltaNoHarnessBranch In RoutedThrough(True).List
            ReturnList.Add(Branch)
        Next

        Return ReturnList
    End Function

    ''' <summary>
    ''' This function returns the displayed label on the connected terminal on the given side
    ''' This is for true terminal strip so that the label is printed on each side
    ''' We do not display side label in the case of splices
    ''' </summary>
    Private Function GetConnectedLabelForSide(ByVal Side As Sides) As String
        Dim LocalPort As List(Of VeltaNoObject) = GetPortForSide(Side)

        Dim LocalConnectionPort As VeltaNoConnectionPort = Nothing
        ' No adjusted port usually means the wire is being created, so the raw ports are used just
        ' to produce labels.
        If LocalPort.Count = 0 Then
            'If local port is nothing then the user is creating the wire. So we use the raw one just to add the labels
            Dim RawPorts As List(Of VeltaNoObject) = GetRawConnectedPorts()
            Dim TargetPort As VeltaNoConnectionPort = Nothing
            Select Case Side
                Case Sides.Source
                    If RawPorts.Count > 0 Then
                        TargetPort = TryCast(RawPorts(0), VeltaNoConnectionPort)
                    End If
                Case Else
                    If RawPorts.Count > 1 Then
                        TargetPort = TryCast(RawPorts(1), VeltaNoConnectionPort)
                    End If
            End Select

            If TargetPort Is Nothing Then
                Return ""
            End If

            'if we are on a splice then do not display a label
            If TargetPort.ParentTerminalJunction IsNot Nothing AndAlso TargetPort.ParentTerminalJunction.ParentTerminalStrip IsNot Nothing Then
                Return TargetPort.ParentTerminalJunction.ParentTerminalStrip.DisplayedLabel
            End If
        Else
            LocalConnectionPort = TryCast(LocalPort(0), VeltaNoConnectionPort)
            Select Case True
                Case LocalConnectionPort Is Nothing
                    Return ""

                Case Else
                    Dim Label As String = LocalConnectionPort.DisplayedLabelV2(Nothing)

                    If LocalConnectionPort.ParentTerminalJunction IsNot Nothing Then
                        ' Junction ports get their terminal side appended in brackets after the
                        ' label.
                        Label &= " (" & LocalConnectionPort.GetTerminalSideLabelForPort & ")"
                    End If

                    Return Label
            End Select
        End If

        Return ""
    End Function

    Private Function GetPortForSide(ByVal Side As Sides) As List(Of VeltaNoObject)
        Dim ReturnList As New List(Of VeltaNoObject)

        ' Flipping swaps the side before any index is chosen. On a flipped wire, Source uses
        ' RawPorts(1) as its reference port.
        Side = GetSideBasedOnFlippedStatus(Side)

        Dim RawPorts As List(Of VeltaNoObject) = GetRawConnectedPorts()
        ' With fewer than two raw ports neither side can be resolved, which is the case while a
        ' wire is still being drawn.
        If RawPorts.Count < 2 Then
            Return ReturnList
        End If

        Dim ReferencePort As VeltaNoConnectionPort = Nothing
        Dim TargetPort As VeltaNoConnectionPort = Nothing
        Select Case Side
            Case Sides.Source
                ReferencePort = TryCast(RawPorts(0), VeltaNoConnectionPort)
                If ReferencePort Is Nothing Then Return ReturnList

                TargetPort = TryCast(RawPorts(1), VeltaNoConnectionPort)
                If TargetPort Is Nothing Then Return ReturnList

            Case Else
                ReferencePort = TryCast(RawPorts(1), VeltaNoConnectionPort)
                If ReferencePort Is Nothing Then Return ReturnList

                TargetPort = TryCast(RawPorts(0), VeltaNoConnectionPort)
                If TargetPort Is Nothing Then Return ReturnList
        End Select

        'If the reference connection point represents a port then return the port
        If ReferencePort.ParentTerminalJunction Is Nothing OrElse ReferencePort.ParentTerminalJunction.ParentTerminalStrip Is Nothing Then
            'The tested port is recognised as stand alone and not part of a multiway junction
            ReturnList.Add(ReferencePort)
            Return ReturnList
        Else
            ' The port is part of a group. We are trying to sort out which
            Dim RCPConnectedToOtherTerminalStrip As Boolean = False
            ' A target on any terminal junction means this end joins two junctions, so the plain
            ' pass-through lookup does not apply.
            If TargetPort.ParentTerminalJunction IsNot Nothing Then RCPConnectedToOtherTerminalStrip = True

            'Search for the linked port
            Dim ReturnPort As VeltaNoConnectionPort = Nothing
            Select Case RCPConnectedToOtherTerminalStrip
                Case False
                    'This is a real pass through from group to group
                    ReturnPort = ReferencePort.ParentTerminalJunction.ParentTerminalStrip.GetJunctionPortConnectedTo(TargetPort)
                Case Else
                    'One of the connection point is connecting two terminal junctions. Therefore we do not take those connections into consideration

                    'if we are connected to the other side of the terminal junction then we return no connection
                    If TargetPort.ParentTerminalJunction.ParentTerminalStrip Is Nothing Then Return ReturnList

                    'The target is on the same terminal strip. Therefore we return the other side of the terminal strip only if we search in the Sides.Source
                    Dim ReturnPortOnSameTerminal As Boolean = False
                    ' Only the Destination side asks for the port on the same strip; for Source
                    ' the same-strip case is looked up as another strip.
                    If TargetPort.ParentTerminalJunction.ParentTerminalStrip Is ReferencePort.ParentTerminalJunction.ParentTerminalStrip Then
                        Select Case Side
                            Case Sides.Destination
                                ReturnPortOnSameTerminal = True
                        End Select
                    End If

                    ReturnPort = ReferencePort.ParentTerminalJunction.ParentTerminalStrip.GetJunctionPortConnectedToOtherTerminalStrip(TargetPort, ReturnPortOnSameTerminal)
            End Select

            ' An unresolved junction yields an empty list rather than the reference port.
            If ReturnPort IsNot Nothing Then
                ReturnList.Add(ReturnPort)
            End If

            Return ReturnList
        End If
    End Function

    Private Function GetSideBasedOnFlippedStatus(ByVal Side As Sides) As Sides
        ' Any failure while reading Flipped leaves the side unchanged, so the wire is treated as
        ' not flipped.
        Try
            If Flipped Then
                Select Case Side
                    Case Sides.Source
                        Return Sides.Destination
                    Case Else
                        Return Sides.Source
                End Select
            Else
                Return Side
            End If

        Catch ex As Exception
            Return Side
        End Try
    End Function


    ''' <summary>
    ''' Return the raw connected ports (ie: On the wire drawing position)
    ''' </summary>
    Public Function GetRawConnectedPorts() As List(Of VeltaNoObject)
        ' Ports are collected in connection traversal order, and that order decides which port
        ' counts as index 0 (source) and which as index 1. Duplicates are dropped.
        Dim ReturnList As New List(Of VeltaNoObject)

        Try
            For Each Connection As VeltaNoConnection In AssociatedConnections.List
                For Each ConnectionPoint As VeltaNoConnectionPoint In Connection.ConnectionPoints.List
                    For Each LinkedConnectionPT As VeltaNoConnectionPoint In ConnectionPoint.ConnectedWorkBlocksConnectionPoints.List
                        If LinkedConnectionPT.RepresentedConnectionPort IsNot Nothing AndAlso ReturnList.Contains(LinkedConnectionPT.RepresentedConnectionPort) = False Then
                            ReturnList.Add(LinkedConnectionPT.RepresentedConnectionPort)
                        End If
                    Next
                Next
            Next

        Catch ex As Exception
            ' Any failure discards the partial list, so callers see either every raw port or none.
            Return New List(Of VeltaNoObject)
        End Try

        Return ReturnList
    End Function
#End Region

#Region "Query functions"
    Public Overrides Function GetConnectedElements() As VeltaNoDictionary
        ' Returns the raw drawing-order ports, with Flipped not applied.
        Return New VeltaNoDictionary(GetRawConnectedPorts())
    End Function

    ''' <summary>
    ''' The base returns False when this object was already reset in the same pass, which stops the
    ''' reset from recursing and repeating.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        'Check if we have already reset the values
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False

        _CashedRoutedThrough = Nothing
        _CashedRoutedThroughConnections = Nothing
        ' Clearing the flag alone is enough; the splice value is recomputed on the next read.
        _ConnectedToSpliceCashed = False
        _CashedDerivedLength = -1

        Return True
    End Function

    ''' <summary>
    ''' Use the route through tool to discover compatible harness branch
    ''' joining the network conected
    ''' </summary>
    Public Sub RouteThroughHarness()
        Dim vls As VeltaNoSession = Session
        ' Routing is refused while the viewer reports a positive status for this call.
        If vls.GetViewerStatusForFunctionCall(cstRouteThroughHarness) > 0 Then Exit Sub

        Dim NewRoutedThroughConnections As New VeltaNoDictionary
        ' With no pair of extremity points, or no route, the new set stays empty and the loop
        ' below unlinks every branch the wire is currently routed through.
        If HarnessExtremityConnectionPoints.Count = 2 Then
            Dim LocalPoint As VeltaNoConnectionPoint = TryCast(HarnessExtremityConnectionPoints.List(0), VeltaNoConnectionPoint)
            Dim TargetPoint As VeltaNoConnectionPoint = TryCast(HarnessExtremityConnectionPoints.List(1), VeltaNoConnectionPoint)
            If LocalPoint IsNot Nothing AndAlso TargetPoint IsNot Nothing Then
                LocalPoint.GetGroupedConnectionsHarnessRoute(TargetPoint, Nothing, Nothing, NewRoutedThroughConnections, Nothing)
            End If
        End If

        ' Works on a copy, walked backwards, so the indexes stay fixed whatever UnlinkFrom does to
        ' the live collection.
        Dim CurrentRoutedThroughElements As New VeltaNoDictionary(RoutedThrough(True))

        'Check existing link to see if we need to unlink from some items
        For i As Integer = CurrentRoutedThroughElements.Count - 1 To 0 Step -1
            Dim BranchItem As VeltaNoHarnessBranch = TryCast(CurrentRoutedThroughElements.List(i), VeltaNoHarnessBranch)
            If BranchItem IsNot Nothing Then
                ' Branches are matched by ID, so a branch kept by the new route keeps its existing
                ' link.
                If NewRoutedThroughConnections.ContainsKey(BranchItem.ID) = False Then
                    UnlinkFrom(BranchItem, VeltaNoRelationalLink.LinkDirections.FROM, "RoutedThrough")
                End If
            End If
        Next

        For Each BranchItem As VeltaNoHarnessBranch In NewRoutedThroughConnections.List
            ' Only branches not already linked are added, so running the route twice creates no
            ' duplicate links.
            If RoutedThrough(True).ContainsKey(BranchItem.ID) = False Then
                'The data new element was not part of the current group
                LinkWith(BranchItem, "RoutedThrough")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Execute the function calls specific to the current class
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Dim ElementaryFunctionCall As String = RibbonItem.GetElementaryFunctionCall()

        ' Calls handled here exit before the base class runs; every other call goes to the base.
        Select Case ElementaryFunctionCall
            Case cstRouteThroughHarness
                If InitialiseUserFunctionCall(cstRouteThroughHarness) = True Then
                    'Calls the main function
                    RouteThroughHarness()
                    CloseUserFunctionCall(cstRouteThroughHarness)
                End If
                Exit Sub

            Case cstFlipWire
                If InitialiseUserFunctionCall(cstFlipWire, True) = True Then
                    'Calls the main function
                    FlipWire(RibbonItem)
                    CloseUserFunctionCall(cstFlipWire)
                End If
                Exit Sub
        End Select

        MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
    End Sub

    Private Sub FlipWire(ByVal RibbonItem As VeltaNoRibbonItem)
        ' Every selected wire is toggled, not only this one, and non-wire selections are skipped.
        ' Each wire is inverted on its own, so a mixed selection stays mixed.
        For Each Item As VeltaNoInterfaces.IVeltaNoUIItem In Session.ActiveUI.SelectedVeltaNoUIItems.InnerList
            Dim Wire As VeltaNoSingleWire = TryCast(Item.SourceVeltaNoObject, VeltaNoSingleWire)
            If Wire IsNot Nothing Then
                Wire.Flipped = Not Wire.Flipped
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gets the lead wire string
    ''' This will call the establish group first 
    ''' </summary>
    Public Overrides Function GetParentDisplayedLabel(Optional ByVal DisplayedParent As VeltaNoObject = Nothing, Optional ByVal Separator As String = "-") As String
        ' The wire is labelled by its parent net when it has one.
        If ParentNet IsNot Nothing Then
            Return ParentNet.GetParentDisplayedLabel(DisplayedParent, Separator)
        Else
            Return MyBase.GetParentDisplayedLabel(DisplayedParent, Separator)
        End If
    End Function

    ''' <summary>
    ''' Returns the ribbon tab associated with the single wire
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate

        'Firstly we get the ribbonTab associated with the base class
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        Dim RT As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        Dim WS As VeltaNoRibbonTabSection = RT.GetOrCreateSection("Wires")
        ' Multiple callers are allowed because FlipWire acts on the whole selection.
        Dim ri As VeltaNoRibbonItem = WS.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "FlipWireLarge", VeltaNoRibbonItem.Sizes.Large, "Flip Source/Destination", Me, cstFlipWire, True)

        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' Reset the quantity and length to the real old value
    ''' </summary>
    Public Sub ResetLength() Implements VeltaNoInterfaces.IVeltaNoBasicWire.ResetLength
        ' Only the length and quantity are reset. The routed-through caches are kept, so the
        ' length is recomputed from the current route.
        _CashedQuantity = -1
        _CashedDerivedLength = -1
    End Sub

    ''' <summary>
    ''' Returns True if the parts of the wire must be listed in the BOMs
    ''' </summary>
    Public Overrides Function ShouldPartsBeListedInBOMs(Optional ByVal ForHarness As Boolean = False) As Boolean
        ' Any failure while checking excludes the parts from the BOM.
        Try
            Select Case True
                Case CatalogueIDProperty Is Nothing
                    Return False

                ' Virtual parts are listed only in harness BOMs.
                Case VirtualPart And Not ForHarness
                    Return False

                Case Not AllowSave
                    Return False
            End Select

            Return True

        Catch ex As Exception
        End Try

        Return False
    End Function
#End Region

End Class
