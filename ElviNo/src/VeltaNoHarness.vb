' Models a harness as an equipotential object and works out which ports, wires, splices, branches
' and parts belong to it. Most queries start from the connections associated with the harness and
' follow them through work-block connection points to the represented work objects. The results
' are then refined through the root object's port-to-wire index: HarnessConnectedPorts feeds
' GetHarnessContent, and both feed the wire list and the BOM grouping. Two caches are kept. The
' child-branch dictionary is built lazily and kept in step by the add, remove and reset overrides.
' The catalogue-ID grouping is stored on the root object keyed by this harness.
Imports System.IO

Public Class VeltaNoHarness
    Inherits VeltaNoEquipotential

    ''' <summary>
    ''' Blank constructor: only the branch cache is reset, and no parent is notified.
    ''' </summary>
    Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
        _CashedChildrenHarnessBranches = Nothing
    End Sub

    ''' <summary>
    ''' Creates a harness under Parent. The base constructor receives True as its last argument. A
    ''' failed base construction leaves CreationError set, and the constructor then returns before
    ''' the parent is told a child was added. Passing FromDerivedClass as True suppresses that
    ''' child-added notification here.
    ''' </summary>
    Sub New(Parent As VeltaNoObject,
            Optional ByVal ClassName As String = "Harness",
            Optional ByVal ConnectionGroup As List(Of VeltaNoConnection) = Nothing,
            Optional ByVal IsSystem As Boolean = False,
            Optional ByVal [ReadOnly] As Boolean = False,
            Optional ByVal FromDerivedClass As Boolean = False)
        MyBase.New(Parent, ConnectionGroup, ClassName, IsSystem, [ReadOnly], True)
        _CashedChildrenHarnessBranches = Nothing

        If CreationError Then Exit Sub

        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

#Region "Cashes"

    ''' <summary>
    ''' Lazily built set of child harness branches. Nothing means the set has not been built yet.
    ''' The add and remove overrides only patch it once it exists, and ResetCashedValues sets it
    ''' back to Nothing.
    ''' </summary>
    Private _CashedChildrenHarnessBranches As VeltaNoDictionary
    ''' <summary>
    ''' Lists the harness branches among the children of this harness.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ChildrenHarnessBranches As VeltaNoDictionary
        Get
            ' Built once from ChildrenWorkObjects, keeping only the entries that cast to
            ' VeltaNoHarnessBranch. Later reads return the same dictionary instance until the
            ' cache is reset.
            If _CashedChildrenHarnessBranches Is Nothing Then
                _CashedChildrenHarnessBranches = New VeltaNoDictionary
                For Each curChildWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
                    Dim CurHarnessBranch As VeltaNoHarnessBranch = TryCast(curChildWorkObject, VeltaNoHarnessBranch)
                    If CurHarnessBranch IsNot Nothing Then
                        _CashedChildrenHarnessBranches.Add(CurHarnessBranch, "")
                    End If
                Next
            End If

            Return _CashedChildrenHarnessBranches
        End Get
    End Property

    ''' <summary>
    ''' Navigation from a harness leads to its associated connections only. If enumerating them
    ''' throws, an empty dictionary is returned instead of a partial one.
    ''' </summary>
    Public Overrides ReadOnly Property NavigationObjects As VeltaNoDictionary
        Get
            Dim Results As New VeltaNoDictionary
            Try
                Dim ProcessedObjects As New HashSet(Of VeltaNoObject)
                For Each curAssoConnection As VeltaNoConnection In AssociatedConnections.List
                    Results.Add(curAssoConnection, "")
                Next
            Catch ex As Exception
                Results = New VeltaNoDictionary
            End Try
            Return Results
        End Get
    End Property

    ''' <summary>
    ''' Groups harness parts by normalised catalogue ID for BOMs. The result is stored in
    ''' RootWorkObject.BomCashes under this harness, so repeated reads reuse it until that cache is
    ''' cleared elsewhere. Without a root object, the grouping is recomputed on every read.
    ''' </summary>
    Public Overrides ReadOnly Property WorkObjectListByCatalogueID As System.Collections.Generic.Dictionary(Of String, VeltaNoDictionary)
        Get
            Dim Results As System.Collections.Generic.Dictionary(Of String, VeltaNoDictionary) = Nothing

            If RootWorkObject IsNot Nothing AndAlso
                    RootWorkObject.BomCashes.ContainsKey(Me) Then
                Results = RootWorkObject.BomCashes(Me)
            End If


            If Results Is Nothing Then
                Results = New System.Collections.Generic.Dictionary(Of String, VeltaNoDictionary)

                ' The empty dictionary is registered in the root cache before it is filled. The
                ' loops below populate that same instance, so the cached entry ends up complete.
                If RootWorkObject IsNot Nothing AndAlso
                        Not RootWorkObject.BomCashes.ContainsKey(Me) Then
                    RootWorkObject.BomCashes.Add(Me, Results)
                End If

                ' Starts from the harness content, then adds every work object returned by
                ' AllWorkObjects for each content item. The dictionary collapses duplicates, and
                ' the Contains check avoids appending items already in the content list.
                Dim CurrentHarnessContent As List(Of VeltaNoObject) = GetHarnessContent()
                Dim HarnessPartsList As New VeltaNoDictionary
                For Each curHarnessElement As VeltaNoWorkObject In CurrentHarnessContent
                    For Each CurSubHarnessElement As VeltaNoWorkObject In curHarnessElement.AllWorkObjects(Nothing, False, True).List
                        HarnessPartsList.Add(CurSubHarnessElement, "")
                    Next
                Next

                For Each curHarnessElement As VeltaNoWorkObject In HarnessPartsList.List
                    If Not (CurrentHarnessContent.Contains(curHarnessElement)) Then
                        CurrentHarnessContent.Add(curHarnessElement)
                    End If
                Next

                'For all the interwires cables:
                For Each curWire As VeltaNoWorkObject In GetHarnessWireList()

                    ' A single wire is counted as its own part. A wire that belongs to a cable is
                    ' replaced by the cable's TopMostCable, so the outer cable is what appears in
                    ' the BOM. A cable wire without a parent or top-most cable is skipped.
                    Dim Cast1 As VeltaNoSingleWire = TryCast(curWire, VeltaNoSingleWire)
                    Dim Cast2 As VeltaNoWire = TryCast(curWire, VeltaNoWire)
                    Select Case True
                        Case Cast1 IsNot Nothing
                            CurrentHarnessContent.Add(curWire)
                        Case Cast2 IsNot Nothing
                            If Cast2.ParentCable IsNot Nothing AndAlso
                                Cast2.ParentCable.TopMostCable IsNot Nothing Then
                                CurrentHarnessContent.Add(Cast2.ParentCable.TopMostCable)
                            End If
                    End Select
                Next

                'For all the parts:
                For Each curWorkObject As VeltaNoWorkObject In CurrentHarnessContent
                    ' Only objects that have a catalogue ID property and should be listed in BOMs
                    ' are grouped. IDs are trimmed and upper-cased, so " ab12 " and "AB12" share
                    ' one group. Blank IDs are dropped.
                    Dim curCatalogueID As String = ""
                    If curWorkObject.CatalogueIDProperty IsNot Nothing AndAlso
                                curWorkObject.ShouldPartsBeListedInBOMs Then
                        curCatalogueID = curWorkObject.CatalogueIDProperty.GetValue(curWorkObject).Trim.ToUpper
                        If curCatalogueID.Trim <> "" Then
                            If Not Results.ContainsKey(curCatalogueID) Then Results.Add(curCatalogueID, New VeltaNoDictionary)
                            Results(curCatalogueID).Add(curWorkObject, "")
                        End If
                    End If
                Next
            End If

            Return Results
        End Get
    End Property

    ''' <summary>
    ''' Collects the ports that the harness represents. The first pass turns each directly connected
    ''' element into ports. The second pass adds the ports of wired subnets that link at least two
    ''' objects represented on the harness.
    ''' </summary>
    Public ReadOnly Property HarnessConnectedPorts As VeltaNoDictionary
        Get
            Dim Results As New VeltaNoDictionary

            Dim ConnectedElements As VeltaNoDictionary = GetElementsConnectedToHarness()

            Dim RemainingWorkObjects As New VeltaNoDictionary
            For Each curConnectedElement As VeltaNoWorkObject In ConnectedElements.List
                Dim CurrentTerminationLug As VeltaNoTerminationLug = TryCast(curConnectedElement, VeltaNoTerminationLug)
                Dim CurrentLocation As VeltaNoLocation = TryCast(curConnectedElement, VeltaNoLocation)
                Dim CurrentTerminalStrip As VeltaNoTerminalStrip = TryCast(curConnectedElement, VeltaNoTerminalStrip)

                ' Select Case True takes the first matching case. A termination lug therefore only
                ' contributes its ConnectedConnectionPort, even if it is also flagged
                ' IncludeInHarness. Elements matching no case are set aside in
                ' RemainingWorkObjects.
                Select Case True
                    Case CurrentTerminationLug IsNot Nothing
                        If CurrentTerminationLug.ConnectedConnectionPort IsNot Nothing Then
                            Results.Add(CurrentTerminationLug.ConnectedConnectionPort, "")
                        End If
                    Case curConnectedElement.IncludeInHarness
                        For Each curPort As VeltaNoConnectionPort In curConnectedElement.GetPertinentHarnessRepresentedPorts.List
                            Results.Add(curPort, "")
                        Next
                    Case CurrentLocation IsNot Nothing
                        For Each curPort As VeltaNoConnectionPort In CurrentLocation.GetPertinentHarnessRepresentedPorts.List
                            Results.Add(curPort, "")
                        Next
                    Case CurrentTerminalStrip IsNot Nothing
                        For Each curPort As VeltaNoConnectionPort In CurrentTerminalStrip.GetPertinentHarnessRepresentedPorts.List
                            Results.Add(curPort, "")
                        Next
                    Case Else
                        RemainingWorkObjects.Add(curConnectedElement, "")
                End Select
            Next

            ' Results2 extends the first-pass ports with those of the set-aside elements. It is
            ' only used as the starting set for the wire scan below; ports from Results2 reach the
            ' returned Results only when that scan adds them through a subnet.
            Dim Results2 As New VeltaNoDictionary(Results)
            For Each curRemainingObject As VeltaNoWorkObject In RemainingWorkObjects.List
                For Each curPort As VeltaNoConnectionPort In curRemainingObject.GetPertinentHarnessRepresentedPorts.List
                    Results2.Add(curPort, "")
                Next
            Next

            If RootWorkObject IsNot Nothing Then
                For Each curHarnessConnectedPort As VeltaNoConnectionPort In Results2.List
                    If RootWorkObject.WireListByConnectedPorts.ContainsKey(curHarnessConnectedPort) Then
                        ' For each wire touching a start port, every other end of the wire is
                        ' examined. An end identical to the start port itself is ignored.
                        For Each curWire As VeltaNoInterfaces.IVeltaNoBasicWire In RootWorkObject.WireListByConnectedPorts(curHarnessConnectedPort).List
                            'If the wires has no other portsfor the harness to represent it on it, we should consider it as not
                            'connected to the harness!
                            For Each CurConnectedPort As VeltaNoConnectionPort In curWire.ConnectedPorts.List
                                If CurConnectedPort IsNot curHarnessConnectedPort Then
                                    Dim NewConnectedPorts As New VeltaNoDictionary
                                    Dim InitPorts As New VeltaNoDictionary
                                    InitPorts.Add(curHarnessConnectedPort, "")
                                    ' The wired subnet is explored from the far end, with
                                    ' InitPorts seeded with the start port. Each port found in the
                                    ' subnet is mapped to its ancestor represented on the harness
                                    ' overview, using the directly connected elements as the
                                    ' reference set.
                                    Dim WiredPorts As VeltaNoDictionary = CurConnectedPort.GetHarnessWiredSubNet(Nothing, InitPorts)
                                    'Next step: check if the wire is connected to the current harness
                                    'For a wire to be part of a harness, it should at least be connected to one more
                                    'present on its initiale parent harness (itself, one of its parents or one of the subparts)
                                    For Each curPort As VeltaNoConnectionPort In WiredPorts.List
                                        Dim CurMostObjectUnderHarness As VeltaNoWorkObject = curPort.GetPortAncestryRepresentedOnHarnessOverview(ConnectedElements)
                                        If CurMostObjectUnderHarness IsNot Nothing Then
                                            NewConnectedPorts.Add(CurMostObjectUnderHarness, "")
                                            'Escape condition on 2 as well:
                                            If NewConnectedPorts.Count > 1 Then Exit For
                                        End If
                                    Next
                                    ' Example: the far end leads to ports under objects P and Q,
                                    ' and both are represented. NewConnectedPorts then reaches 2,
                                    ' the loop exits early, and every port of that subnet is added
                                    ' to Results. A subnet that only reaches one represented
                                    ' object adds nothing.
                                    If NewConnectedPorts.Count > 1 Then
                                        'Ok this path is represents 2 object other than the hosting harness
                                        'It is not considered as started nor ending on the harness
                                        'but still powering other objects

                                        For Each curWiredPort As VeltaNoConnectionPort In WiredPorts.List
                                            Results.Add(curWiredPort, "")
                                        Next
                                    End If
                                End If
                            Next
                        Next
                    End If
                Next
            End If


            Return Results
        End Get
    End Property
#End Region

#Region "Query functionalities"

    ''' <summary>
    ''' Dispatches named queries. Each case compares BaseQuery with an upper-cased name, so callers
    ''' must pass the name in upper case, for example "GETPARTSLIST". Any unmatched name is handed
    ''' to the base class, whose returned result replaces QueryResult.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, _
                                                     ByVal QueryParameters As VeltaNoQueryParameters, _
                                                     ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult

        Select Case BaseQuery
            Case "GetImplentedElements".ToUpper
                QueryResult.ResultList = GetImplentedElements()
            Case "GetPartsList".ToUpper
                QueryResult.ResultList = GetPartsList()
            Case "GetHarnessBranches".ToUpper
                QueryResult.ResultList = GetHarnessBranches()
            Case "GetHarnessSplices".ToUpper
                QueryResult.ResultList = GetHarnessSplices()
            Case "GetHarnessContent".ToUpper
                QueryResult.ResultList = GetHarnessContent()
            Case "GetElementsToImplement".ToUpper
                QueryResult.ResultList = GetElementsToImplement()
            Case "GetHarnessWireList".ToUpper
                QueryResult.ResultList = GetHarnessWireList()
            Case "GetHarnessSpliceConnectivityList".ToUpper
                QueryResult.ResultList = GetHarnessSpliceConnectivityList()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    ''' <summary>
    ''' Returns the port groups of harness splices that have at least one linked connection point
    ''' group. Splice port groups with no links are left out.
    ''' </summary>
    Private Function GetHarnessSpliceConnectivityList() As List(Of VeltaNoObject)
        Dim Results As New List(Of VeltaNoObject)
        For Each CurSplice As VeltaNoSplice In GetHarnessSplices()
            For Each SpliceConnectionPortGroup As VeltaNoConnectionPortGroup In CurSplice.ConnectionPortGroups.List
                If SpliceConnectionPortGroup.LinkedConnectionPointGroups.Count > 0 Then
                    Results.Add(SpliceConnectionPortGroup)
                End If
            Next
        Next

        Return Results
    End Function

    ''' <summary>
    ''' Builds the harness wire list from the wires indexed by harness-connected ports. Without a
    ''' root object there is no port-to-wire index, so the list is empty.
    ''' </summary>
    Private Function GetHarnessWireList() As List(Of VeltaNoObject)
        Dim Results As New List(Of VeltaNoObject)
        If RootWorkObject Is Nothing Then Return Results

        Dim OrderedWireListByDisplayedLabel As New VeltaNoSortedDictionary
        Dim WireListTreated As New VeltaNoDictionary
        For Each curPort As VeltaNoConnectionPort In HarnessConnectedPorts.List
            If RootWorkObject.WireListByConnectedPorts.ContainsKey(curPort) Then
                For Each curWire As VeltaNoInterfaces.IVeltaNoBasicWire In RootWorkObject.WireListByConnectedPorts(curPort).List
                    Dim CurWorkObject As VeltaNoWorkObject = TryCast(curWire, VeltaNoWorkObject)
                    If CurWorkObject IsNot Nothing Then
                        ' A wire is only recorded the first time it is reached. It goes into the
                        ' label-sorted output when it is reached again from another
                        ' harness-connected port. Example: a wire between two harness ports is
                        ' seen at the first port, recorded, then listed at the second. A wire
                        ' touching only one harness port is never listed.
                        If WireListTreated.ContainsKey(curWire.ID) Then
                            OrderedWireListByDisplayedLabel.Add(CurWorkObject.DisplayedLabelV2, CurWorkObject)
                        Else
                            WireListTreated.Add(CurWorkObject, "")
                        End If
                    End If
                Next
            End If
        Next

        ' The output follows the sorted dictionary's label order rather than port discovery order.
        For Each curWire As VeltaNoWorkObject In OrderedWireListByDisplayedLabel.List
            Results.Add(curWire)
        Next

        Return Results
    End Function

    ''' <summary>
    ''' Lists harness content that is not yet linked to the harness, comparing each item against the
    ''' elements reached through the associated connections.
    ''' </summary>
    Private Function GetElementsToImplement() As List(Of VeltaNoObject)
        Dim Results As New List(Of VeltaNoObject)
        Dim ConnectedElementList As VeltaNoDictionary = GetElementsConnectedToHarness()
        'Another piece of code which should contain specificities elsewhere   
        For Each curHarnessContentElement As VeltaNoWorkObject In GetHarnessContent()
            Dim CurPort As VeltaNoConnectionPort = TryCast(curHarnessContentElement, VeltaNoConnectionPort)
            Select Case True
                'Check if the port is already connected to the harness
                Case CurPort IsNot Nothing
                    ' A port counts as already implemented when one of its ancestors is
                    ' represented among the connected elements. Only ports with no such ancestor
                    ' are returned.
                    Dim CurrentParent As VeltaNoWorkObject = CurPort.GetPortAncestryRepresentedOnHarnessOverview(ConnectedElementList)
                    If CurrentParent Is Nothing Then
                        'Yes: add it to the pertinent ports list!
                        Results.Add(CurPort)
                    End If
                ' Accessory subclasses are skipped entirely. Any other item is returned only when
                ' its ID is absent from the connected element list.
                Case curHarnessContentElement.Class IsNot Nothing AndAlso
                        curHarnessContentElement.Class.IsSubClassOf("Accessory")
                    'We don't take accessories on harness
                    Continue For
                Case Else
                    'For a harness content item to implement:
                    If Not ConnectedElementList.ContainsKey(curHarnessContentElement.ID) Then
                        'The harness content item is not amongst the harness connected objects
                        'For porst, we assume that they are not connected to the harness
                        Results.Add(curHarnessContentElement)
                    End If
            End Select
        Next
        Return Results
    End Function

    ''' <summary>
    ''' Returns the raw ports found by GetConnectedPortsRepresentedOnHarness. An empty dictionary is
    ''' returned when there is no root object to supply the port-to-wire index.
    ''' </summary>
    Private Function GetHarnessConnectedPorts(Optional ByVal Unfiltered As Boolean = False) As VeltaNoDictionary
        Dim Results As New VeltaNoDictionary

        If RootWorkObject Is Nothing Then Return Results

        Return GetConnectedPortsRepresentedOnHarness(AssociatedConnections, RootWorkObject.WireListByConnectedPorts)
    End Function

    ''' <summary>
    ''' List the objects which need to be powered in the context of a harness:
    ''' </summary>
    ''' <returns></returns>
    Public Function GetHarnessConnectedPorts() As VeltaNoDictionary
        ' Expands the raw harness ports into everything interconnected with them, then keeps only
        ' the port entries.
        Dim Results As New VeltaNoDictionary

        If RootWorkObject Is Nothing Then Return Results

        Dim RawResults As VeltaNoDictionary = GetConnectedPortsRepresentedOnHarness(AssociatedConnections, RootWorkObject.WireListByConnectedPorts)

        Dim StartingPorts As New VeltaNoDictionary(RawResults)

        Dim InterconnectedPorts As New VeltaNoDictionary(RawResults)
        ' InterconnectedPorts is passed back into each call and replaced by its result, so the set
        ' grows with each starting port. The starting ports are read from a separate copy, so that
        ' set does not change during the loop.
        For Each CurStartingPort As VeltaNoConnectionPort In StartingPorts.List
            InterconnectedPorts = CurStartingPort.GetInterconnectedElements(InterconnectedPorts)
        Next

        'Here we have to make sure that non port objects in the connected objects list (InterconnectedPorts) ar not simply 
        'interconnected through an unwired port. It would be the case if 2 spliced wires connect 2 ends of a path not belonging
        'to the harness!!!
        'We would then have 2 objects on the same subnet starting on the harness, in which case the subnet should NOT be
        'considered as part of the harness for the objects themselves!!!
        For I = InterconnectedPorts.Count - 1 To 0 Step -1
            Dim CurObject As VeltaNoBaseObject = InterconnectedPorts.List(I)

            Dim CurStartPort As VeltaNoConnectionPort = TryCast(CurObject, VeltaNoConnectionPort)
            If CurStartPort Is Nothing Then
                'if it has objects in its subnet which are not represented on a startpath, we should remove them
                'its not yet possible to start from one connected port to one connected port and get something on the harness!
                InterconnectedPorts.Remove(I)
            End If
        Next

        Return InterconnectedPorts
    End Function

    ''' <summary>
    ''' Builds the label-sorted harness content. It combines a representative object for each
    ''' harness-connected port, connected elements of the "Harness element" class, and descendant
    ''' work objects that carry a catalogue ID property.
    ''' </summary>
    Private Function GetHarnessContent(Optional ByVal Unfiltered As Boolean = False) As List(Of VeltaNoObject)
        Dim Results As New List(Of VeltaNoObject)

        Dim ConnectedElementList As VeltaNoDictionary = GetElementsConnectedToHarness()

        Dim RemainingElementList As New VeltaNoDictionary
        ' Each port is replaced by its pertinent harness parent when it has one. Otherwise it is
        ' replaced by those of its termination lugs that are directly connected to the harness.
        For Each CurrentConnectedPort As VeltaNoConnectionPort In HarnessConnectedPorts.List
            Dim CurrentParent As VeltaNoWorkObject = CurrentConnectedPort.GetPertinentHarnessParent()

            Select Case True
                'Check if the port is already connected to the harness
                Case CurrentParent IsNot Nothing
                    'Yes: add it to the pertinent ports list!
                    RemainingElementList.Add(CurrentParent, "")
                ' When the port has termination lugs but none of them is directly connected,
                ' nothing is added for that port. The bare port is only used when it has neither a
                ' pertinent parent nor any termination lug.
                Case CurrentConnectedPort.ConnectedTerminationLugs.Count > 0
                    'If the port is connected to a termination lug which is already connected to the ports, consider just the lug
                    'and not the port
                    For Each curLinkedTerminationLug As VeltaNoTerminationLug In CurrentConnectedPort.ConnectedTerminationLugs.List
                        If ConnectedElementList.ContainsKey(curLinkedTerminationLug.ID) Then
                            RemainingElementList.Add(curLinkedTerminationLug, "")
                        End If
                    Next
                Case Else
                    'No (Either there is no parent connected, or the port is part of a connected termination lug): add the port to the list
                    RemainingElementList.Add(CurrentConnectedPort, "")
            End Select
        Next

        ' Harness-element subclasses among the directly connected elements are content even when
        ' they contributed no port.
        For Each curConnectedElement As VeltaNoWorkObject In ConnectedElementList.List
            If curConnectedElement.Class IsNot Nothing AndAlso
               curConnectedElement.Class.IsSubClassOf("Harness element") Then
                RemainingElementList.Add(curConnectedElement, "")
            End If
        Next

        For Each curChildWorkObject As VeltaNoWorkObject In AllWorkObjects(Nothing, False, False).List
            If curChildWorkObject.CatalogueIDProperty IsNot Nothing Then
                RemainingElementList.Add(curChildWorkObject, "")
            End If
        Next


        'Ok, we have to sort now the remaining Dictionary alphabetically according to the labels of the work objects
        'Add items in a sorted dictionary:
        Dim OrderedDic As New VeltaNoSortedDictionary
        ' Sorting is keyed on DisplayedLabelV2, so the returned list follows the sorted
        ' dictionary's label order. The RemainingElementList dictionary has already merged objects
        ' reached by more than one route.
        For Each CurObject As VeltaNoWorkObject In RemainingElementList.List
            OrderedDic.Add(CurObject.DisplayedLabelV2, CurObject)
        Next

        'Add the key values in the Results list
        For Each CurObject As VeltaNoWorkObject In OrderedDic.List
            Results.Add(CurObject)
        Next


        Return Results
    End Function

    ''' <summary>
    ''' Filters the harness content down to splices. The label ordering from GetHarnessContent is
    ''' kept.
    ''' </summary>
    Private Function GetHarnessSplices() As List(Of VeltaNoObject)
        Dim Results As New List(Of VeltaNoObject)
        For Each CurWorkObject As VeltaNoWorkObject In GetHarnessContent()
            Dim CurSplice As VeltaNoSplice = TryCast(CurWorkObject, VeltaNoSplice)
            If CurSplice IsNot Nothing Then
                Results.Add(CurSplice)
            End If
        Next
        Return Results
    End Function

    ''' <summary>
    ''' Lists the child branches from the lazy branch cache. The sorted dictionary is keyed on
    ''' curBranch(False), and the list follows that key order.
    ''' </summary>
    Private Function GetHarnessBranches() As List(Of VeltaNoObject)
        Dim Results As New List(Of VeltaNoObject)

        'Build a hierarchically sorted branch dictionary
        Dim SortedBranchDic As New VeltaNoSortedDictionary

        For Each curBranch As VeltaNoHarnessBranch In ChildrenHarnessBranches.List
            SortedBranchDic.Add(curBranch(False), curBranch)
        Next

        For Each curBranch As VeltaNoHarnessBranch In SortedBranchDic.List
            Results.Add(curBranch)
        Next

        Return Results
    End Function

#End Region

    ''' <summary>
    ''' Builds the harness parts list in two passes. The first pass takes this harness's own
    ''' listable work objects, keyed by DisplayedLabelV2. The second takes listable objects under
    ''' each implemented element that pass ShouldBeIncludedInHarnessPartsList, keyed by the object's
    ''' (False) value.
    ''' </summary>
    Public Overrides Function GetPartsList() As List(Of VeltaNoObject)
        Dim Results As New List(Of VeltaNoObject)


        Dim OrderedPartsList As New VeltaNoSortedDictionary

        'Adding the doc objects:
        For Each curDocObject As VeltaNoWorkObject In AllWorkObjects(Nothing, False, False).List
            If curDocObject.ShouldPartsBeListedInPartsLists Then OrderedPartsList.Add(curDocObject.DisplayedLabelV2, curDocObject)
        Next

        'Adding also the children of the implemented elements:
        For Each CurImplementedElement As VeltaNoWorkObject In GetImplentedElements()
            ' Each implemented element is expanded with AllWorkObjects using True as the second
            ' argument, unlike the first pass. Objects not meant for parts lists are skipped
            ' before the harness filter is applied.
            For Each curImplementedObject As VeltaNoWorkObject In CurImplementedElement.AllWorkObjects(Nothing, True, False).List
                If Not curImplementedObject.ShouldPartsBeListedInPartsLists Then Continue For
                If ShouldBeIncludedInHarnessPartsList(curImplementedObject) Then
                    OrderedPartsList.Add(curImplementedObject(False), curImplementedObject)
                End If
            Next
        Next

        'Add the key values in the Results list
        For Each CurObject As VeltaNoWorkObject In OrderedPartsList.List
            Results.Add(CurObject)
        Next

        Return Results
    End Function

    ''' <summary>
    ''' Decides whether an object under an implemented element belongs in the harness parts list. It
    ''' does so if its class derives from "Harness element" or "Termination lug", or if it is
    ''' flagged IncludeInHarness. A missing object or class gives False.
    ''' </summary>
    Private Function ShouldBeIncludedInHarnessPartsList(ByVal WorkObject As VeltaNoWorkObject) As Boolean
        'Assume false:
        If WorkObject Is Nothing OrElse WorkObject.Class Is Nothing Then Return False

        Select Case True
            Case WorkObject.Class.IsSubClassOf("Harness element")
                Return True
            Case WorkObject.Class.IsSubClassOf("Termination lug")
                Return True
            Case WorkObject.IncludeInHarness
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Follows associated connections to the work objects represented by the connected work blocks.
    ''' It returns them sorted by DisplayedLabelV2, with each object appearing once. Points whose
    ''' work block or represented object is missing are skipped.
    ''' </summary>
    Private Function GetImplentedElements() As List(Of VeltaNoObject)
        Dim Results As New List(Of VeltaNoObject)
        Try
            Dim OrderedImplementedElements As New VeltaNoSortedDictionary
            For Each curConnection As VeltaNoConnection In AssociatedConnections.List
                For Each curConnectionPoint As VeltaNoConnectionPoint In curConnection.ConnectionPoints.List
                    For Each CurImplementedConnectionPoint As VeltaNoConnectionPoint In curConnectionPoint.ConnectedWorkBlocksConnectionPoints.List
                        If CurImplementedConnectionPoint.ParentWorkBlock IsNot Nothing AndAlso
                                CurImplementedConnectionPoint.ParentWorkBlock.RepresentedWorkObject IsNot Nothing AndAlso
                                Not Results.Contains(CurImplementedConnectionPoint.ParentWorkBlock.RepresentedWorkObject) Then
                            OrderedImplementedElements.Add(CurImplementedConnectionPoint.ParentWorkBlock.RepresentedWorkObject.DisplayedLabelV2, CurImplementedConnectionPoint.ParentWorkBlock.RepresentedWorkObject)
                        End If
                    Next
                Next
            Next

            ' The sorted output is copied in order, and the Contains check keeps each object only
            ' once. If anything in the traversal throws, an empty list is returned rather than a
            ' partial one.
            For Each curWorkObject As VeltaNoWorkObject In OrderedImplementedElements.List
                If Not Results.Contains(curWorkObject) Then
                    Results.Add(curWorkObject)
                End If
            Next

            Return Results
        Catch ex As Exception
            Return New List(Of VeltaNoObject)
        End Try
    End Function

    ''' <summary>
    ''' The base reset runs first. If it reports False, this method returns False without touching
    ''' the branch cache. Otherwise the cache is set to Nothing, so the next read of
    ''' ChildrenHarnessBranches rebuilds it from the children.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False

        _CashedChildrenHarnessBranches = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Adds nothing beyond the base reset; it only passes the base result through.
    ''' </summary>
    Public Overrides Function ResetCachedLinksAndObjects(Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCachedLinksAndObjects(AlreadyResetObjects) Then Return False


        Return True
    End Function

    ''' <summary>
    ''' The branch cache is only patched when it has already been built. An unbuilt cache will pick
    ''' up the new child when it is built lazily. The ID check prevents a branch from being added
    ''' twice.
    ''' </summary>
    Public Overrides Sub AddObjectToChildrenCashes(AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        If _CashedChildrenHarnessBranches IsNot Nothing Then
            Dim CastChild As VeltaNoHarnessBranch = TryCast(AddedObject, VeltaNoHarnessBranch)
            If CastChild IsNot Nothing AndAlso Not _CashedChildrenHarnessBranches.ContainsKey(CastChild.ID) Then _CashedChildrenHarnessBranches.Add(CastChild, "")
        End If
    End Sub

    ''' <summary>
    ''' This mirrors the add override: a built cache loses the branch if its ID is present, and an
    ''' unbuilt cache is left for the next lazy build.
    ''' </summary>
    Public Overrides Sub RemoveObjectFromChildrenCashes(RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        If _CashedChildrenHarnessBranches IsNot Nothing Then
            Dim CastChild As VeltaNoHarnessBranch = TryCast(RemovedObject, VeltaNoHarnessBranch)
            If CastChild IsNot Nothing AndAlso _CashedChildrenHarnessBranches.ContainsKey(CastChild.ID) Then _CashedChildrenHarnessBranches.Remove(CastChild)
        End If
    End Sub

    ''' <summary>
    ''' Finds harness connection points for an object. For each work object that AllWorkObjects
    ''' returns for it, this walks up the parent chain until the root is reached. The first
    ''' non-empty CorrespondingHarnessConnectionPoints is returned.
    ''' </summary>
    Public Shared Function GetConnectedHarnessConnectionPoints(ByVal CurrentConnectedWorkObject As VeltaNoWorkObject) As VeltaNoDictionary
        Dim Results As VeltaNoDictionary = Nothing
        ' A missing object gives Nothing. If no ancestor yields points, the value of the last
        ' lookup is returned, which may be Nothing or empty.
        If CurrentConnectedWorkObject Is Nothing Then Return Nothing

        For Each CurParentree As VeltaNoWorkObject In CurrentConnectedWorkObject.AllWorkObjects(Nothing, True, False).List
            Dim CurAncestorWorkObject As VeltaNoWorkObject = CurParentree
            ' A root object is never queried itself. A broken parent chain (no parent) ends the
            ' climb for that entry, and the next entry is then tried.
            Do While Not CurAncestorWorkObject.IsRootObject
                Results = CurAncestorWorkObject.CorrespondingHarnessConnectionPoints(Nothing)
                If Results IsNot Nothing AndAlso Results.Count > 0 Then
                    Return Results
                End If
                CurAncestorWorkObject = CurAncestorWorkObject.ParentWorkObject
                If CurAncestorWorkObject Is Nothing Then Exit Do
            Loop
        Next

        Return Results
    End Function

    ''' <summary>
    ''' Returns the work objects represented by work blocks connected to the associated connections,
    ''' deduplicated by the dictionary. It is empty when there are no associated connections.
    ''' </summary>
    Private Function GetElementsConnectedToHarness() As VeltaNoDictionary
        Dim Results As New VeltaNoDictionary

        If AssociatedConnections Is Nothing OrElse AssociatedConnections.Count = 0 Then
            Return Results
        End If

        For Each CurInjectionsConnectionObject As VeltaNoConnection In AssociatedConnections.List
            For Each CurConnectionPoint As VeltaNoConnectionPoint In CurInjectionsConnectionObject.ConnectionPoints.List
                For Each CurConnectedConnectionPoint As VeltaNoConnectionPoint In CurConnectionPoint.ConnectedWorkBlocksConnectionPoints.List
                    If CurConnectedConnectionPoint.ParentWorkBlock IsNot Nothing AndAlso
                            CurConnectedConnectionPoint.ParentWorkBlock.RepresentedWorkObject IsNot Nothing Then
                        Results.Add(CurConnectedConnectionPoint.ParentWorkBlock.RepresentedWorkObject, "")
                    End If
                Next
            Next
        Next
        Return Results
    End Function

    ''' <summary>
    ''' Finds the ports of wires that are reached from two or more ports on harness-connected
    ''' blocks. Either input being missing or empty returns an empty result straight away.
    ''' </summary>
    Public Shared Function GetConnectedPortsRepresentedOnHarness(Connections As VeltaNoDictionary,
                                                                 ByVal WireListByConnectedPorts As System.Collections.Generic.Dictionary(Of VeltaNoConnectionPort, VeltaNoDictionary)) As VeltaNoDictionary

        Dim Results As New VeltaNoDictionary

        If WireListByConnectedPorts Is Nothing OrElse WireListByConnectedPorts.Count = 0 Then
            Return Results
        End If

        If Connections Is Nothing OrElse Connections.Count = 0 Then
            Return Results
        End If

        'Second, we should handle another case: bhen several harness branches link 2 connected objects themselves,
        'only one of the harness should be represented! -> Find a signature to identify them and only keep one

        'Build the list of connected objects represented on the harness:
        Dim ConnectedRepresentedWorkObjects As New VeltaNoDictionary

        For Each CurInjectionsConnectionObject As VeltaNoConnection In Connections.List

            For Each CurConnectionPoint As VeltaNoConnectionPoint In CurInjectionsConnectionObject.ConnectionPoints.List

                ' Each connected block is replaced by its pertinent harness ports, and each of
                ' those ports is looked up in the port-to-wire index. Ports with no wires
                ' contribute nothing.
                For Each CurConnectedConnectionPoint As VeltaNoConnectionPoint In CurConnectionPoint.ConnectedWorkBlocksConnectionPoints.List
                    If CurConnectedConnectionPoint.ParentWorkBlock IsNot Nothing Then
                        'Replace each object by its represented pertinent harness objet (can be itself):
                        For Each CurPertinentHarnessPort As VeltaNoConnectionPort In CurConnectedConnectionPoint.ParentWorkBlock.GetPertinentHarnessRepresentedPorts.List
                            If WireListByConnectedPorts.ContainsKey(CurPertinentHarnessPort) Then
                                Dim CurrentWiresList As VeltaNoDictionary = WireListByConnectedPorts(CurPertinentHarnessPort)
                                For Each curConnectedWorkObject As VeltaNoWorkObject In CurrentWiresList.List
                                    'Normally, we should have one harness for each nodes
                                    'If 2 different harness reach the same port, they should represent them
                                    'on the same node of the tree (start node of the cabling tree: the pertinent harness port)
                                    'There is NO NEED to represent them twice!
                                    If Not ConnectedRepresentedWorkObjects.ContainsKey(curConnectedWorkObject.ID) Then
                                        ConnectedRepresentedWorkObjects.Add(curConnectedWorkObject, "")
                                    Else
                                        Dim CurrentWorkObject As VeltaNoWorkObject = curConnectedWorkObject
                                        Dim CurrentWires As VeltaNoInterfaces.IVeltaNoBasicWire = TryCast(CurrentWorkObject, VeltaNoInterfaces.IVeltaNoBasicWire)
                                        If CurrentWires IsNot Nothing Then
                                            For Each CurWireConnectedPort As VeltaNoConnectionPort In CurrentWires.ConnectedPorts.List
                                                Results.Add(CurWireConnectedPort, "")
                                            Next
                                        End If
                                        'If it is not new, we don't need to treat it a second time!
                                        Continue For
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
            Next
        Next

        Return Results

    End Function
End Class
