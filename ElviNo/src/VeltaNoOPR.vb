' Models an off-page reference block (an OPR here) on a drawing sheet, which joins connection
' points on different sheets through relational links to other VeltaNoOPR instances. It keeps
' three lazily built caches: the linked OPRs, the child connection points and the "Allow
' multi-links" flag. The link hooks, the child-cache hooks and ResetCashedValues clear or patch
' these caches. The connection-tracing functions do not trace from this block's own point; they
' pass the work to the connection points of valid linked OPRs, sharing processed-point collections
' that stop revisits across sheets. The remaining members hook the block into drawing, hit
' testing, moving, query evaluation, navigation between linked sheets, and ribbon commands for
' flipping and for marking the root work object's default feed or return OPR.
Imports System.Drawing

Public Class VeltaNoOPR
    Inherits VeltaNoGraphicalBlock
    Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier

    ''' <summary>
    ''' Passes straight to the base blank-object constructor; none of the sheet-position or event
    ''' work of the full constructor runs.
    ''' </summary>
    Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    Sub New(ByVal Parent As VeltaNoObject, _
            ByVal SubObjects As List(Of VeltaNoGraphicalObject), _
            ByVal ContextGraphicalElement As VeltaNoGraphicalElement, _
            Optional GraphicalBlockClassName As String = "OPR", _
            Optional IsSystem As Boolean = False, _
            Optional [ReadOnly] As Boolean = False, _
            Optional FromDerivedClass As Boolean = False, _
            Optional ReferencePoint As Point = Nothing)
        ' The base always receives True in the argument position where this constructor's own
        ' FromDerivedClass flag would go.
        MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, ReferencePoint)

        ' The sheet position is reset before the child-added notification below, so that
        ' notification comes after the reset.
        ResetSheetPositionValue()

        ' A derived class passes FromDerivedClass = True and then raises the parent notification
        ' itself; otherwise it is raised here exactly once.
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If

    End Sub
    ''' <summary>
    ''' Flag telling whether _CashedLinkedOPRs is current; the link-cache hooks and
    ''' ResetCashedValues set it back to False.
    ''' </summary>
    Protected _LinkedOPRsCashed As Boolean = False
    Protected _CashedLinkedOPRs As VeltaNoDictionary
    ''' <summary>
    ''' Returns the cached dictionary itself, not a copy, so a caller that edits it changes the
    ''' cache until the next invalidation; DeleteObject wraps it in a new dictionary for that
    ''' reason.
    ''' </summary>
    Public ReadOnly Property LinkedOPRs As VeltaNoDictionary
        Get
            If Not _LinkedOPRsCashed Then
                _CashedLinkedOPRs = New VeltaNoDictionary
                ' Links in every direction (NONE) with an empty filter are fetched, and only the
                ' VeltaNoOPR instances among them are kept, each added with an empty value.
                Dim Links As List(Of VeltaNoObject) = GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.NONE, "")

                For Each Link As VeltaNoObject In Links
                    Dim LinkedOPR As VeltaNoOPR = TryCast(Link, VeltaNoOPR)
                    If Not LinkedOPR Is Nothing Then _CashedLinkedOPRs.Add(LinkedOPR, "")
                Next
                _LinkedOPRsCashed = True
            End If
            Return _CashedLinkedOPRs
        End Get
    End Property
    ReadOnly Property ConnectionPoint As VeltaNoConnectionPoint
        Get
            ' Nothing when the block's Position is not a connection point; GetEquipotential,
            ' GetConnectedElements and GetConnectedElementsFromLinkedOPRs check for this before
            ' using it.
            Return TryCast(Position, VeltaNoConnectionPoint)
        End Get
    End Property
    ''' <summary>
    ''' Nothing means "not built yet"; the child-cache hooks only patch it once it exists, and
    ''' ResetCashedValues sets it back to Nothing.
    ''' </summary>
    Protected _CashedConnectionPoints As VeltaNoDictionary
    ReadOnly Property ConnectionPoints As VeltaNoDictionary Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier.ConnectionPoints
        Get
            ' Built from the direct Children only, so connection points nested deeper inside child
            ' objects are not listed.
            If _CashedConnectionPoints Is Nothing Then
                _CashedConnectionPoints = New VeltaNoDictionary
                For Each Child As VeltaNoObject In Children.List
                    Dim Cp As VeltaNoConnectionPoint = TryCast(Child, VeltaNoConnectionPoint)
                    If Not Cp Is Nothing Then _CashedConnectionPoints.Add(Cp, "")
                Next
            End If
            Return _CashedConnectionPoints
        End Get
    End Property
    Protected _CashedAllowMultiLinksPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Protected _CashedAllowMultiLinks As Boolean
    Public Overrides Property AllowMultiLinks As Boolean
        Get
            ' The cached property definition doubles as the "value is cached" flag. While it is
            ' Nothing, the next read fetches the definition again and re-reads the stored value.
            ' Only the exact cstVeltaNoTRUE value counts as True; any other stored value reads as
            ' False.
            If _CashedAllowMultiLinksPropertyDefinition Is Nothing Then
                _CashedAllowMultiLinksPropertyDefinition = [Class]("Allow multi-links", True)
                Dim Value As String = _CashedAllowMultiLinksPropertyDefinition.GetValue(Me, True)
                If Value = cstVeltaNoTRUE Then
                    _CashedAllowMultiLinks = True
                Else
                    _CashedAllowMultiLinks = False
                End If
            End If
            Return _CashedAllowMultiLinks
        End Get
        Set(Value As Boolean)
            ' Comparing with the getter can itself refresh the cached value first; writing an
            ' equal value returns without touching the stored property.
            If Value = AllowMultiLinks Then Exit Property
            ' The definition is fetched again before writing, because the getter may have left the
            ' cached one as Nothing.
            _CashedAllowMultiLinksPropertyDefinition = [Class]("Allow multi-links", True)
            Select Case Value
                Case True
                    _CashedAllowMultiLinksPropertyDefinition.SetValue(Me, cstVeltaNoTRUE, True, False)
                Case Else
                    ' Any False value is stored as cstVeltaNoFALSE, while the getter treats
                    ' everything other than cstVeltaNoTRUE as False.
                    _CashedAllowMultiLinksPropertyDefinition.SetValue(Me, cstVeltaNoFALSE, True, False)
            End Select
            ' The setter leaves _CashedAllowMultiLinks unchanged; clearing the definition makes
            ' the next read fetch the value just written.
            _CashedAllowMultiLinksPropertyDefinition = Nothing
            Exit Property
        End Set
    End Property
    Overrides ReadOnly Property [DisplayedLabel](Optional UseExtendedLabel As Boolean = False) As String
        Get
            ' UseExtendedLabel is ignored; the base label is always requested without extension
            ' and the sheet position is appended after one space, e.g. a base label "OPR1" and
            ' sheet position "12" give "OPR1 12".
            Return MyBase.DisplayedLabel(False) & " " & SheetPosition
        End Get
    End Property
    Public Overrides ReadOnly Property IsNavigationalObject() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property NavigationObjects As VeltaNoDictionary
        Get
            ' A fresh dictionary is built on every call, so Navigate can count it without touching
            ' the LinkedOPRs cache.
            Dim List As New VeltaNoDictionary
            For Each LinkedOPR As VeltaNoOPR In LinkedOPRs.List
                List.Add(LinkedOPR, "")
            Next
            ' With no linked OPRs the block navigates to itself, so the list never comes back
            ' empty.
            If List.Count = 0 Then List.Add(Me, "") 'In case of single OPR on a page
            Return List
        End Get
    End Property
    Public Overrides ReadOnly Property AllSubConnectionPoints As VeltaNoDictionary Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier.AllSubConnectionPoints
        Get
            ' A new dictionary instance is returned rather than the cached ConnectionPoints
            ' object, so callers do not hold the cache itself.
            Return New VeltaNoDictionary(ConnectionPoints)
        End Get
    End Property
    ReadOnly Property ParentConnectionPointCarrier As VeltaNoInterfaces.IVeltaNoConnectionPointCarrier Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier.ParentConnectionPointCarrier
        Get
            ' Parent(False) is cast to the carrier interface; a parent that does not implement it
            ' gives Nothing.
            Return TryCast(Parent(False), VeltaNoInterfaces.IVeltaNoConnectionPointCarrier)
        End Get
    End Property
    Overrides ReadOnly Property CanScale As Boolean
        Get
            Return False
        End Get
    End Property
    Overrides ReadOnly Property CanAddConnectionPoint As Boolean
        Get
            Return True
        End Get
    End Property
    Overrides Sub SetPosition(ByVal NewPosition As Point, Optional MustRefresh As Boolean = True)
        ' The first placement creates the block's connection point at NewPosition, with this block
        ' as the first constructor argument; MustRefresh is passed inverted in the sixth argument
        ' position.
        If ConstructionPoints.Count = 0 Then
            Dim Cp As VeltaNoConnectionPoint = New VeltaNoConnectionPoint(Me, NewPosition.X, NewPosition.Y, False, False, Not MustRefresh, True)

        Else
            ' Once points exist, index 1 of the existing Position's relative coordinates is
            ' overwritten instead, with False as the second argument.
            Position.RelativeX(1, False) = NewPosition.X
            Position.RelativeY(1, False) = NewPosition.Y
        End If
    End Sub
    Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, _
                          Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' When the base reports False, this class's caches are also left untouched and False is
        ' passed up, so callers can tell that nothing was reset.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then
            Return False
        End If
        ' All three local caches are dropped together, so the next reads rebuild linked OPRs,
        ' connection points and the multi-links flag.
        _LinkedOPRsCashed = False
        _CashedConnectionPoints = Nothing
        _CashedAllowMultiLinksPropertyDefinition = Nothing
        Return True
    End Function
    Overrides Sub AddToLinkCash(ByVal LinkToAdd As VeltaNoRelationalLink)
        MyBase.AddToLinkCash(LinkToAdd)
        ' A new link may join or drop an OPR, so the linked-OPR list is rebuilt lazily on the next
        ' read.
        _LinkedOPRsCashed = False
    End Sub
    Overrides Sub RemoveFromLinkCash(ByVal LinkToRemove As VeltaNoRelationalLink)
        MyBase.RemoveFromLinkCash(LinkToRemove)
        _LinkedOPRsCashed = False
    End Sub
    Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)
        MyBase.AddObjectToChildrenCashes(AddedObject)
        ' An unbuilt cache needs no patch, because it will be rebuilt from Children in full on
        ' first read.
        If _CashedConnectionPoints Is Nothing Then Exit Sub
        Dim CP As VeltaNoConnectionPoint = TryCast(AddedObject, VeltaNoConnectionPoint)
        If CP Is Nothing Then Exit Sub
        ' The ID check keeps the same connection point from being added twice when the hook fires
        ' repeatedly.
        If _CashedConnectionPoints.ContainsKey(CP.ID) Then Exit Sub
        _CashedConnectionPoints.Add(CP, "")
    End Sub
    Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        If _CashedConnectionPoints Is Nothing Then Exit Sub
        Dim CP As VeltaNoConnectionPoint = TryCast(RemovedObject, VeltaNoConnectionPoint)
        If CP Is Nothing Then Exit Sub
        ' Removal is skipped for points the cache never held, so the call is a no-op for unknown
        ' points.
        If Not _CashedConnectionPoints.ContainsKey(CP.ID) Then Exit Sub
        _CashedConnectionPoints.Remove(CP)
    End Sub

#Region "Connections"
    Overrides Sub LinkWithGraphicalBlock(ByVal GraphicalBlockBlockToLinkWith As VeltaNoGraphicalBlock)
        ' Only another OPR can be linked; any other graphical block is silently ignored.
        Dim OPR As VeltaNoOPR = TryCast(GraphicalBlockBlockToLinkWith, VeltaNoOPR)
        If OPR Is Nothing Then Exit Sub
        ' The link is made with an empty name and Nothing in the third argument; the final True is
        ' passed on to LinkWith.
        LinkWith(OPR, "", Nothing, True)
    End Sub
    Overloads Function GetGroupedConnections(ByVal ProcessedConnectionPoints As HashSet(Of String), _
                                             ByRef AssociatedEquipotentials As VeltaNoGroupedConnectionsNetList, _
                                             Optional ByVal ProcessedConnections As List(Of VeltaNoConnection) = Nothing, _
                                             Optional FlowThrough As Boolean = True, _
                                             Optional ByRef ConnectedConnectionPorts As VeltaNoDictionary = Nothing) As List(Of VeltaNoConnection)

        ' Missing accumulators are created here so a top-level call can pass Nothing; the HashSet
        ' is a reference, so points the callee records are visible to the caller.
        If ProcessedConnections Is Nothing Then ProcessedConnections = New List(Of VeltaNoConnection)
        If ProcessedConnectionPoints Is Nothing Then ProcessedConnectionPoints = New HashSet(Of String)
        If ConnectedConnectionPorts Is Nothing Then ConnectedConnectionPorts = New VeltaNoDictionary
        ' Each linked OPR stands for the same signal on another sheet, so tracing continues from
        ' its connection point rather than from this block's own.
        For Each LinkedOPR As VeltaNoOPR In LinkedOPRs.List
            ' Invalid linked OPRs, as judged by IsValid(False, False), are skipped instead of
            ' traced.
            If Not LinkedOPR.IsValid(False, False) Then
                Continue For
            End If
            ' A linked OPR whose position ID is already in the processed set was reached earlier,
            ' which stops back-and-forth recursion between OPRs that link to each other.
            If Not ProcessedConnectionPoints.Contains(LinkedOPR.Position.ID) Then
                ' The position index of the linked point, taken relative to its own top-level
                ' parent, picks every connection point sharing that spot on the other sheet.
                Dim ConnectionPointPositionIndex As String = LinkedOPR.ConnectionPoint.Index(LinkedOPR.TopLevelParentGraphicalElement)
                Dim ConnectionPointsByPositions As VeltaNoConnectionPointsByPositions = LinkedOPR.TopLevelParentGraphicalObject.ConnectionPointPositionList
                Dim ConnectionPointList As VeltaNoDictionary = ConnectionPointsByPositions.Item(ConnectionPointPositionIndex)
                ' The ProcessedConnections list returned by the callee replaces the local one, so
                ' results from each linked OPR build up in order.
                ProcessedConnections = LinkedOPR.ConnectionPoint.GetGroupedConnections(ConnectionPointList, AssociatedEquipotentials, ProcessedConnectionPoints, ProcessedConnections, FlowThrough, ConnectedConnectionPorts, True, False)
            End If
        Next
        Return ProcessedConnections
    End Function
    ''' <summary>
    ''' ProcessedConnectionPoints has no default here and is read by Contains below, so callers must
    ''' pass an existing set.
    ''' </summary>
    Overloads Function GetGroupedConnectionsForHarnessBranch(ByRef ProcessedConnectionPoints As HashSet(Of String), _
                                                     Optional ByVal NetBranchConnections As VeltaNoDictionary = Nothing, _
                                                     Optional ByRef ProcessedConnections As VeltaNoDictionary = Nothing, _
                                                     Optional OverrideNetBranchClass As Boolean = False) As VeltaNoDictionary

        ' Both dictionaries are created on demand; the result of each callee replaces
        ' NetBranchConnections, so branches gathered from several linked OPRs build up in one
        ' dictionary.
        If NetBranchConnections Is Nothing Then NetBranchConnections = New VeltaNoDictionary
        If ProcessedConnections Is Nothing Then ProcessedConnections = New VeltaNoDictionary
        For Each LinkedOPR As VeltaNoOPR In LinkedOPRs.List

            If Not LinkedOPR.IsValid(False, False) Then
                Continue For
            End If
            If Not ProcessedConnectionPoints.Contains(LinkedOPR.Position.ID) Then
                Dim ConnectionPointPositionIndex As String = LinkedOPR.ConnectionPoint.Index(LinkedOPR.TopLevelParentGraphicalElement)
                Dim ConnectionPointsByPositions As VeltaNoConnectionPointsByPositions = LinkedOPR.TopLevelParentGraphicalObject.ConnectionPointPositionList
                Dim ConnectionPointList As VeltaNoDictionary = ConnectionPointsByPositions.Item(ConnectionPointPositionIndex)
                NetBranchConnections = LinkedOPR.ConnectionPoint.GetGroupedConnectionsForHarnessBranch(ConnectionPointList, NetBranchConnections, ProcessedConnectionPoints, ProcessedConnections, OverrideNetBranchClass)
            End If
        Next
        Return NetBranchConnections
    End Function
    Overloads Function GetGroupedConnectionsForSingleWire(ByVal SingleWireCalculator As VeltaNoSingleWireGroupCalculator, _
                                                          ByVal StartingPort As VeltaNoConnectionPort, _
                                                          ByVal ConnectionSubGroup As VeltaNoConnectionSubGroup, _
                                                          Optional ByRef ProcessedConnectionPoints As VeltaNoDictionary = Nothing, _
                                                          Optional ByRef ProcessedConnections As VeltaNoDictionary = Nothing, _
                                                          Optional ByRef SingleWireConnectionGroup As VeltaNoDictionary = Nothing) As VeltaNoConnectionPort

        'This function is fundamental and is in charge of keeping different works objects associated to the same electrical pe on different sheets connected.
        If SingleWireConnectionGroup Is Nothing Then SingleWireConnectionGroup = New VeltaNoDictionary
        ' The processed collections are dictionaries keyed by ID here, unlike the HashSet used by
        ' GetGroupedConnections.
        If ProcessedConnectionPoints Is Nothing Then ProcessedConnectionPoints = New VeltaNoDictionary
        If ProcessedConnections Is Nothing Then ProcessedConnections = New VeltaNoDictionary
        Dim PortsAreConnected As Boolean = False
        ' The links are read directly from LinkedObjects each time rather than from the LinkedOPRs
        ' cache, and only VeltaNoOPR entries are traced.
        For Each LinkedOPRobject As VeltaNoObject In LinkedObjects(VeltaNoRelationalLink.LinkDirections.NONE, "").List
            Dim LinkedOPR As VeltaNoOPR = TryCast(LinkedOPRobject, VeltaNoOPR)
            If Not LinkedOPR Is Nothing Then
                If Not LinkedOPR.IsValid(False, False) Then
                    Continue For
                End If
                If Not ProcessedConnectionPoints.ContainsKey(LinkedOPR.Position.ID) Then
                    Dim ConnectionPointPositionIndex As String = LinkedOPR.ConnectionPoint.Index(LinkedOPR.TopLevelParentGraphicalElement)
                    Dim ConnectionPointsByPositions As VeltaNoConnectionPointsByPositions = LinkedOPR.TopLevelParentGraphicalObject.ConnectionPointPositionList
                    Dim ConnectionPointList As VeltaNoDictionary = ConnectionPointsByPositions.Item(ConnectionPointPositionIndex)
                    Dim ConnectedPort As VeltaNoConnectionPort = _
                        LinkedOPR.ConnectionPoint.GetGroupedConnectionsForSingleWire(SingleWireCalculator, StartingPort, ConnectionSubGroup, ProcessedConnectionPoints, ProcessedConnections, SingleWireConnectionGroup, True)
                    ' The search stops at the first linked OPR whose trace yields a port; Nothing
                    ' is returned only when none of them does.
                    If Not ConnectedPort Is Nothing Then Return ConnectedPort
                End If
            End If
        Next
        Return Nothing
    End Function
    Overloads Function GetGroupedConnectionsForCableWire(Optional ByRef ProcessedConnectionPoints As VeltaNoDictionary = Nothing, _
                                                         Optional ByRef CurrentConnectionPath As VeltaNoDictionary = Nothing, _
                                                         Optional ByRef PossiblePaths As List(Of VeltaNoDictionary) = Nothing) As Boolean
        If ProcessedConnectionPoints Is Nothing Then ProcessedConnectionPoints = New VeltaNoDictionary
        If CurrentConnectionPath Is Nothing Then CurrentConnectionPath = New VeltaNoDictionary
        If PossiblePaths Is Nothing Then PossiblePaths = New List(Of VeltaNoDictionary)

        Dim PortsAreConnected As Boolean = False
        ' Unlike the other tracers, only the first valid, unprocessed linked OPR is traced; its
        ' Boolean result is returned even when False, and the remaining linked OPRs are not tried.
        For Each LinkedOPR As VeltaNoOPR In LinkedOPRs.List
            If Not LinkedOPR.IsValid(False, False) Then
                Continue For
            End If
            If Not ProcessedConnectionPoints.ContainsKey(LinkedOPR.Position.ID) Then
                Dim ConnectionPointPositionIndex As String = LinkedOPR.ConnectionPoint.Index(LinkedOPR.TopLevelParentGraphicalElement)
                Dim ConnectionPointsByPositions As VeltaNoConnectionPointsByPositions = LinkedOPR.TopLevelParentGraphicalObject.ConnectionPointPositionList
                Dim ConnectionPointList As VeltaNoDictionary = ConnectionPointsByPositions.Item(ConnectionPointPositionIndex)
                Return LinkedOPR.ConnectionPoint.GetGroupedConnectionsForCableWire(ProcessedConnectionPoints, CurrentConnectionPath, PossiblePaths)
            End If
        Next
        ' False is returned when every linked OPR is invalid or already processed, or when there
        ' are none.
        Return False
    End Function
    Overloads Function GetGroupedConnectionsHarnessRoute(ByVal SearchedConnectionPoint As VeltaNoConnectionPoint, _
                                     Optional ByRef ProcessedConnectionPoints As VeltaNoDictionary = Nothing, _
                                     Optional ByRef ProcessedConnections As VeltaNoDictionary = Nothing, _
                                     Optional ByRef HarnessRouteConnectionGroup As VeltaNoDictionary = Nothing, _
                                     Optional ByRef TrueConnectionList As VeltaNoDictionary = Nothing) As Boolean

        ' ProcessedConnectionPoints is not created on demand, so callers must pass an existing
        ' dictionary.
        If HarnessRouteConnectionGroup Is Nothing Then HarnessRouteConnectionGroup = New VeltaNoDictionary
        If ProcessedConnections Is Nothing Then ProcessedConnections = New VeltaNoDictionary
        For Each LinkedOPR As VeltaNoOPR In LinkedOPRs.List

            If Not LinkedOPR.IsValid(False, False) Then
                Continue For
            End If
            If Not ProcessedConnectionPoints.ContainsKey(LinkedOPR.Position.ID) Then
                Dim ConnectionPointPositionIndex As String = LinkedOPR.ConnectionPoint.Index(LinkedOPR.TopLevelParentGraphicalElement)
                Dim ConnectionPointsByPositions As VeltaNoConnectionPointsByPositions = LinkedOPR.TopLevelParentGraphicalObject.ConnectionPointPositionList
                Dim ConnectionPointList As VeltaNoDictionary = ConnectionPointsByPositions.Item(ConnectionPointPositionIndex)
                ' The first linked OPR whose route search reaches SearchedConnectionPoint ends the
                ' loop with True; failures move on to the next one.
                If LinkedOPR.ConnectionPoint.GetGroupedConnectionsHarnessRoute(SearchedConnectionPoint, ProcessedConnectionPoints, ProcessedConnections, HarnessRouteConnectionGroup, TrueConnectionList) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function
    Function GetDirectlyConnectedWorkObjectPorts(ByVal StartingPort As VeltaNoConnectionPort, _
                                            Optional ByRef DirectlyConnectedPorts As VeltaNoDictionary = Nothing, _
                                            Optional ByRef ProcessedConnectionPoints As VeltaNoDictionary = Nothing, _
                                            Optional ByRef ProcessedConnections As VeltaNoDictionary = Nothing, _
                                            Optional ByRef CurrentBridgeFamily As VeltaNoBridgeFamily = Nothing) As VeltaNoDictionary

        If DirectlyConnectedPorts Is Nothing Then DirectlyConnectedPorts = New VeltaNoDictionary
        ' With no starting port the (possibly new) DirectlyConnectedPorts dictionary is returned
        ' at once, before any tracing.
        If StartingPort Is Nothing Then Return DirectlyConnectedPorts
        If ProcessedConnections Is Nothing Then ProcessedConnections = New VeltaNoDictionary
        For Each LinkedOPR As VeltaNoOPR In LinkedOPRs.List
            If Not LinkedOPR.IsValid(False, False) Then
                Continue For
            End If
            ' ProcessedConnectionPoints is not created on demand, so callers must pass an existing
            ' dictionary.
            If Not ProcessedConnectionPoints.ContainsKey(LinkedOPR.Position.ID) Then
                Dim ConnectionPointPositionIndex As String = LinkedOPR.ConnectionPoint.Index(LinkedOPR.TopLevelParentGraphicalElement)
                Dim ConnectionPointsByPositions As VeltaNoConnectionPointsByPositions = LinkedOPR.TopLevelParentGraphicalObject.ConnectionPointPositionList
                Dim ConnectionPointList As VeltaNoDictionary = ConnectionPointsByPositions.Item(ConnectionPointPositionIndex)
                ' The dictionary each callee returns becomes the accumulator for the next linked
                ' OPR, so the ports found across every linked sheet are merged.
                DirectlyConnectedPorts = LinkedOPR.ConnectionPoint.GetDirectlyConnectedWorkObjectPorts(StartingPort, DirectlyConnectedPorts, ProcessedConnectionPoints, ProcessedConnections, CurrentBridgeFamily)
            End If
        Next
        Return DirectlyConnectedPorts
    End Function
#End Region

    Overrides Sub Draw(ByVal Context As VeltaNoDictionary, _
                       ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As Color, _
                       Optional ByVal DrawingAreaOffSet As Point = Nothing, _
                       Optional ByVal ConsiderScale As Boolean = True, Optional ForThumbnail As Boolean = False, Optional ShowEmptyAttributeNames As Boolean = False, Optional SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        ' The block's own graphics are drawn by the base first, so connection points are painted
        ' on top of them.
        MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
        ' During print rendering, a block that is not printable stops here, so its connection
        ' points are not printed either.
        If Not Printable AndAlso VeltaNoGlobalStuff.DrawForPrint Then Exit Sub
        ' Thumbnails leave out connection points; in normal drawing each point gets its own copy
        ' of the context with itself added, so sibling points do not share one context.
        If Not ForThumbnail Then
            For Each ConnectionPoint As VeltaNoConnectionPoint In ConnectionPoints.List
                Dim Drawncontext As New VeltaNoDictionary(Context)
                Drawncontext.Add(ConnectionPoint, "")
                ConnectionPoint.Draw(Drawncontext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, False, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Points are appended without checking for duplicates, so a list that already holds them
    ''' receives them again.
    ''' </summary>
    Overrides Function ListAllConnectionPoints(Optional ByVal CurrentList As List(Of VeltaNoConnectionPoint) = Nothing) As List(Of VeltaNoConnectionPoint)
        If CurrentList Is Nothing Then CurrentList = New List(Of VeltaNoConnectionPoint)
        For Each CP As VeltaNoConnectionPoint In ConnectionPoints.List
            CurrentList.Add(CP)
        Next
        Return CurrentList
    End Function
    Overrides Function EvaluateQuery(ByVal BaseQuery As String, _
                                           ByVal QueryParameters As VeltaNoQueryParameters, _
                                           ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim List As New List(Of VeltaNoObject)
        ' Each query has an alias pair, e.g. "SHEET" or "GETSHEETNUMBER"; scalar results go
        ' through QueryResult(True) and object lists through ResultList.
        Select Case BaseQuery
            Case "SHEET", "GetSheetNumber".ToUpper
                QueryResult(True) = GetSheetNumber(QueryParameters)
            Case "ROW", "GetRowNumber".ToUpper
                QueryResult(True) = GetRowNumber(QueryParameters)
            Case "COLUMN", "GetColumnNumber".ToUpper
                QueryResult(True) = GetColumnNumber(QueryParameters)
            Case "GETLINKEDOPRS", "GetLinkedOPRs".ToUpper
                QueryResult.ResultList = GetLinkedOPRs()
            Case "GETEQUIPOTENTIAL", "GETNET"
                QueryResult.ResultList = GetEquipotential()
            Case "GetConnectionPoints".ToUpper
                QueryResult.ResultList = GetConnectionPoints()
                Exit Select
            Case "GetConnectedElementsFromLinkedOPRs".ToUpper
                QueryResult.ResultList = GetConnectedElementsFromLinkedOPRs()
                Exit Select
            Case "GetConnectedElements".ToUpper
                QueryResult.ResultList = GetConnectedElements()
                Exit Select
            Case Else
                ' Unrecognised query names are handled by the base class, which also decides the
                ' returned result object.
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function
    Private Function GetConnectionPoints() As List(Of VeltaNoObject)
        Dim List As New List(Of VeltaNoObject)
        ' Any exception while listing gives an empty list, so a query never fails because of this
        ' listing.
        Try
            For Each CP As VeltaNoConnectionPoint In ConnectionPoints.List
                List.Add(CP)
            Next
            Return List
        Catch ex As Exception
            Return New List(Of VeltaNoObject)
        End Try
    End Function
    Private Function GetEquipotential() As List(Of VeltaNoObject)
        Dim List As New List(Of VeltaNoObject)
        If ConnectionPoint Is Nothing Then Return List
        ' Only the first connection with an associated equipotential counts, so the result has
        ' zero or one item and depends on the dictionary's order.
        For Each ConnectionCouple As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In ConnectionPoint.GetConnectedConnections(False)
            Dim Connection As VeltaNoConnection = ConnectionCouple.Value
            If Not Connection.AssociatedEquipotential Is Nothing Then
                List.Add(Connection.AssociatedEquipotential)
                Exit For
            End If
        Next
        Return List
    End Function
    Private Function GetLinkedOPRs() As List(Of VeltaNoObject)
        Dim List As New List(Of VeltaNoObject)
        ' Copies the cached linked OPRs into a plain list, so query consumers never hold the cache
        ' itself.
        For Each LinkedOPR As VeltaNoOPR In LinkedOPRs.List
            List.Add(LinkedOPR)
        Next
        Return List
    End Function
    Public Overrides Sub Navigate(Optional ByVal SourceBlock As VeltaNoGraphicalElement = Nothing)
        ' Navigation needs both an active UI and an opened editor; without either the call does
        ' nothing.
        If Session.ActiveUI Is Nothing Then Exit Sub
        Dim Editor As VeltaNoInterfaces.IVeltaNoUI = Session.ActiveUI.GetOpenedEditor()
        If Editor Is Nothing Then Exit Sub
        ' The source object is recorded before the target opens, so the UI knows which OPR the
        ' jump started from.
        Session.ActiveUI.SourceNavigationObject = Me
        Dim NavigationList As VeltaNoDictionary = NavigationObjects
        Select Case NavigationList.Count
            Case 0
                MyBase.Navigate(Nothing)
            ' With one target its view opens directly; a block with no links has itself as the one
            ' target, so its own view opens.
            Case 1
                Dim TargetElement As VeltaNoGraphicalElement = TryCast(NavigationList.List(0), VeltaNoGraphicalElement)
                If Not TargetElement Is Nothing Then Editor.OpenView(TargetElement, True, True)
            ' Several linked OPRs show a single-selection tree built from the "Linked OPRs"
            ' explorer query, and only the first selected block is opened.
            Case Else
                Dim LinkedOPRsQuery As VeltaNoExplorerQuery = ExplorerQueries(Nothing)("Linked OPRs")
                Dim SelectedObjects As List(Of VeltaNoObject) = VeltaNoGlobalStuff.Session.ActiveUI.ShowExplorer(Me, VeltaNoInterfaces.VeltaNoViewSetups.TreeViewOnly, VeltaNoInterfaces.TreeViewSetups.SingleSelection, "", LinkedOPRsQuery, True, "", False, False, False, False)
                If Not SelectedObjects Is Nothing AndAlso SelectedObjects.Count > 0 Then
                    Dim SelectedBlock As VeltaNoGraphicalBlock = TryCast(SelectedObjects(0), VeltaNoGraphicalBlock)
                    If Not SelectedBlock Is Nothing Then Editor.OpenView(SelectedBlock, True, True)
                End If
        End Select
    End Sub
    Sub UnlinkFromOPRs(ByVal OPRsToUnlinkFrom As VeltaNoDictionary)
        ' Every entry must be a VeltaNoOPR, because the typed For Each converts each item and
        ' fails on any other type.
        For Each OPR As VeltaNoOPR In OPRsToUnlinkFrom.List
            ' Each link is removed in every direction (NONE) with an empty name, passing True as
            ' the final argument.
            UnlinkFrom(OPR, VeltaNoRelationalLink.LinkDirections.NONE, "", True)
        Next
    End Sub
    Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        ' The base template is filled first, so the OPR items are added to the tabs and sections
        ' it created.
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        Dim HomeTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        Dim HomeSection As VeltaNoRibbonTabSection

        HomeSection = HomeTab.GetOrCreateSection("Flip OPR", "")
        ' The flip command is added in every case and is sent back through ExecuteFunctionCall
        ' under cstFlipOPR.
        Dim FlipOPRItem As VeltaNoRibbonItem = HomeSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, _
                                                         False, cstFlipOPR, _
                                                         VeltaNoRibbonItem.Sizes.Large, _
                                                         "Flip Off-page reference", Me, cstFlipOPR, False, False, Nothing, False, "")
        ' The default feed and return buttons are left out only when the block is both in a
        ' library and the root object, since Not A OrElse Not B equals Not (A AndAlso B).
        If Not IsInLibrary OrElse Not IsRootObject Then
            Dim OPRSection As VeltaNoRibbonTabSection
            OPRSection = HomeTab.GetOrCreateSection("Default OPRs", "")
            Dim DefaultFeedOPRItem As VeltaNoRibbonItem
            Dim DefaultReturnOPRItem As VeltaNoRibbonItem
            DefaultFeedOPRItem = OPRSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, _
                                    True, "FeedOPR", VeltaNoRibbonItem.Sizes.Large, _
                                    "Default feed OPR", Me, cstSetAsFeedOPR, False, True, Nothing, False, "")
            DefaultReturnOPRItem = OPRSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, _
                        True, "ReturnOPR", VeltaNoRibbonItem.Sizes.Large, _
                        "Default return OPR", Me, cstSetAsReturnOPR, False, True, Nothing, False, "")
            ' The new buttons light up when this block is already the root work object's feed or
            ' return OPR.
            SetOPRItems(DefaultFeedOPRItem, DefaultReturnOPRItem)
        End If

        Dim ExplorationSection As VeltaNoRibbonTabSection
        ExplorationSection = HomeTab.GetOrCreateSection("OpenView", "")
        ExplorationSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, _
                            False, "ExploreBlock", VeltaNoRibbonItem.Sizes.Medium, _
                            "Explore OPR", Me, cstExploreOPR, True, False, Nothing, False, "")
        Return UIMenuAndRibbonTemplate
    End Function
    Private Sub SetOPRItems(Optional ByVal DefaultFeedItem As VeltaNoRibbonItem = Nothing, _
                            Optional ByVal DefaultReturnItem As VeltaNoRibbonItem = Nothing)
        ' Either item may be omitted; SetAsFeedOPR and SetAsReturnOPR pass only the item they
        ' changed.
        If Not DefaultFeedItem Is Nothing Then
            Dim OPR As VeltaNoOPR = RootWorkObject.FeedOPR
            If Object.ReferenceEquals(OPR, Me) Then
                ' Items are only ever set to Active here; an item for an OPR that is not the
                ' current default keeps whatever status it already had.
                DefaultFeedItem.Status = VeltaNoRibbonItem.Statuses.Active
            End If
        End If
        If Not DefaultReturnItem Is Nothing Then
            Dim OPR As VeltaNoOPR = RootWorkObject.ReturnOPR
            If Object.ReferenceEquals(OPR, Me) Then
                DefaultReturnItem.Status = VeltaNoRibbonItem.Statuses.Active
            End If
        End If
    End Sub
    Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case cstSetAsFeedOPR
                SetAsFeedOPR(RibbonItem)
            Case cstSetAsReturnOPR
                SetAsReturnOPR(RibbonItem)
            Case cstFlipOPR
                ' The flip is placed between the initialise and close calls for cstFlipOPR, so
                ' those calls bracket every display change it makes.
                InitialiseUserFunctionCall(cstFlipOPR, True)
                FlipOPR()
                CloseUserFunctionCall(cstFlipOPR, False)
            Case cstExploreOPR
                ' MyBase.Explore is called directly, bypassing this class's Explore override,
                ' which would explore the first connected connection instead.
                MyBase.Explore("")
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, False)
        End Select
    End Sub
    Sub FlipOPR()
        ' Kept constant as True so the Case below matches objects that are currently displayed.
        Dim Displayed As Boolean = True
        ' Every drawing-object child has its visibility inverted, e.g. a shown symbol and a hidden
        ' mirrored symbol swap places; non-drawing children are not touched.
        For Each GraphicalObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
            Dim DrawingObject As VeltaNoDrawingObject = TryCast(GraphicalObject, VeltaNoDrawingObject)
            If DrawingObject Is Nothing Then Continue For
            Select Case DrawingObject.Displayed
                Case Displayed
                    DrawingObject.Displayed = False
                    Continue For
            End Select
            DrawingObject.Displayed = True
        Next
        Exit Sub
    End Sub
    Private Sub SetAsFeedOPR(ByVal RibbonItem As VeltaNoRibbonItem)
        ' The item's status as it stands when the handler runs decides the action: Active makes
        ' this block the feed OPR, Inactive withdraws it.
        Select Case RibbonItem.Status
            Case VeltaNoRibbonItem.Statuses.Inactive
                ' Deactivation clears the feed OPR only if it is this block, so another OPR's
                ' assignment is never cleared.
                If Object.ReferenceEquals(RootWorkObject.FeedOPR, Me) Then RootWorkObject.FeedOPR = Nothing
            Case VeltaNoRibbonItem.Statuses.Active
                RootWorkObject.FeedOPR = Me
        End Select
        ' The feed item's status is refreshed from the root work object's new feed OPR.
        SetOPRItems(RibbonItem)
    End Sub
    Private Sub SetAsReturnOPR(ByVal RibbonItem As VeltaNoRibbonItem)
        Select Case RibbonItem.Status
            Case VeltaNoRibbonItem.Statuses.Inactive
                ' As with the feed OPR, only this block's own assignment is cleared.
                If Object.ReferenceEquals(RootWorkObject.ReturnOPR, Me) Then RootWorkObject.ReturnOPR = Nothing
            Case VeltaNoRibbonItem.Statuses.Active
                RootWorkObject.ReturnOPR = Me
        End Select
        ' Only the return item is passed, leaving the feed item as it was.
        SetOPRItems(, RibbonItem)
    End Sub
    Public Overrides Sub FormatPainterPaste(ByVal SourceGraphicalObject As VeltaNoGraphicalObject)
        ' Overridden as a no-op, so format-painter pastes leave OPR blocks unchanged.
        Exit Sub
    End Sub
    Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, _
                               Optional ByVal ConfirmationMessage As Boolean = True, _
                               Optional ByVal OverrideSystemObject As Boolean = False, _
                           Optional ByVal DeleteFromCutOperation As Boolean = False)

        ' Copies of the linked-OPR set and the root work object are taken before the base deletion
        ' runs.
        Dim LinkedOPRs As New VeltaNoDictionary(Me.LinkedOPRs)
        Dim WorkObject As VeltaNoWorkObject = RootWorkObject
        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)
        Exit Sub
    End Sub
    Overrides Sub Move(ByVal Context As VeltaNoDictionary, ByVal InputRelativeDelta As Point, ByVal ZoomRatio As Single, _
                       ByVal SnapStatus As VeltaNoGraphicalElement.GridSnapStatuses, _
                       Optional ByVal MovedObjects As VeltaNoDictionary = Nothing, _
                       Optional ByVal ParentMove As Boolean = False, Optional MustRaiserefresh As Boolean = True)
        ' Unless a copy is in process, each connection on each connection point is stretched by
        ' the same delta before the block moves, with the connection's far end passed as the
        ' linked point.
        If Not VeltaNoGraphicalObject.CopyInProcess Then
            For Each ConnectionPoint As VeltaNoConnectionPoint In AllSubConnectionPoints.List
                For Each ConnectionCouple As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In ConnectionPoint.GetConnectedConnections(False)
                    Dim Connection As VeltaNoConnection = ConnectionCouple.Value
                    Dim LinkedConnectionPoint As VeltaNoConnectionPoint = ConnectionCouple.Key
                    Connection.StretchIfRequired(Context, MovedObjects, LinkedConnectionPoint, InputRelativeDelta)
                Next
            Next
        End If
        MyBase.Move(Context, InputRelativeDelta, ZoomRatio, SnapStatus, MovedObjects, ParentMove, MustRaiserefresh)
        ' When no user action is in process, the top-level parent's connections are rebuilt right
        ' after the move.
        If Not Session.ActiveUI.UserActionInProcess Then
            TopLevelParentGraphicalObject.UpdateConnections()
        End If
    End Sub
    Overrides Sub Explore(Optional ByVal PropertyName As String = "")
        ' Exploring an OPR means exploring the first connection on its point; the base Explore
        ' runs only when the point has no connections.
        Dim ConnectionList As Dictionary(Of VeltaNoConnectionPoint, VeltaNoConnection) = ConnectionPoint.GetConnectedConnections(False)
        For Each ConnectionCouple As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In ConnectionList
            Dim Connection As VeltaNoConnection = ConnectionCouple.Value
            Connection.Explore("")
            Exit Sub
        Next
        MyBase.Explore(PropertyName)
    End Sub
    Public Sub AddConnectionPoint(ByVal MousePosition As Point) Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier.AddConnectionPoint
        ' The new point is stored relative to the block's stored position, e.g. a click at (120,
        ' 80) on a block stored at (100, 50) places it at (20, 30).
        Dim CpXposition As Integer = MousePosition.X - Position.StoredPosition.X
        Dim CpYposition As Integer = MousePosition.Y - Position.StoredPosition.Y
        Dim ConnectionPoint As New VeltaNoConnectionPoint(Me, CpXposition, CpYposition, False, False, False, True)
    End Sub
    Overrides Function HitTest(ByRef Context As VeltaNoDictionary, _
                               ByVal AbsoluteMousePosition As Point, _
                               ByVal GraphicalDisplayGraphics As Graphics, _
                               ByVal ZoomRatio As Single, _
                               ByVal SelectedObjects As VeltaNoSelectedUIItemList, _
                               Optional ByVal ConsiderScale As Boolean = True, _
                               Optional SurfaceTest As Boolean = False, _
                               Optional SourceScale As Single = 1, Optional ShowEmptyAttributeNames As Boolean = False, _
                               Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing) As VeltaNoGraphicalElement
        ' Connection points win the hit test over the block body, except for surface tests, which
        ' go straight to the base.
        If Not SurfaceTest Then
            For Each Connectionpoint As VeltaNoConnectionPoint In ConnectionPoints.List
                Dim Newcontext As New VeltaNoDictionary(Context)
                Newcontext.Add(Connectionpoint, "")
                ' Points are tested with a source scale of 1 and no source position, whatever the
                ' block itself received.
                Dim E As VeltaNoGraphicalElement = Connectionpoint.HitTest(Newcontext, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, SurfaceTest, 1, ShowEmptyAttributeNames, Nothing, MarginOffSet)
                If Not E Is Nothing Then
                    ' On a hit the caller's ByRef context is replaced by the one extended with the
                    ' hit point, so later actions address that point.
                    Context = Newcontext
                    Return E
                End If
            Next
        End If
        Return MyBase.HitTest(Context, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, SurfaceTest, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)
    End Function
    Public Overrides Function GetFirstLevelDisplayedLabel() As String
        ' Same text as DisplayedLabel: base label plus sheet position.
        Return DisplayedLabel(False)
    End Function
    Private Function GetConnectedElements() As List(Of VeltaNoObject)
        Dim List As New List(Of VeltaNoObject)
        Try
            ' A block without linked OPRs or without a connection point returns an empty list
            ' rather than tracing.
            If LinkedOPRs.Count = 0 Then Return List
            If ConnectionPoint Is Nothing Then Return List
            Dim ProcessedConnectionPorts As New VeltaNoDictionary
            ' The position list is rebuilt from the top-level object's connection point list when
            ' this point's index is missing, so the lookup below finds an entry.
            If Not TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(ConnectionPoint.Index(TopLevelParentGraphicalObject)) Then
                TopLevelParentGraphicalObject.ListConnectionPointsByPosition(TopLevelParentGraphicalObject.ConnectionPointList)
            End If
            Dim ConnectionsAtpeOPRelement As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList.Item(ConnectionPoint.Index(TopLevelParentGraphicalObject))
            ' Grouping runs with FlowThrough False and only fills ProcessedConnectionPorts, the
            ' ports reached on this sheet; the returned connections are not used here.
            ConnectionPoint.GetGroupedConnections(ConnectionsAtpeOPRelement, Nothing, Nothing, Nothing, False, ProcessedConnectionPorts, False, False)
            Dim ProcessedConnectionPortsSortedList As New VeltaNoSortedDictionary
            For Each ConnectionPort As VeltaNoConnectionPort In ProcessedConnectionPorts.List
                ' Ports are keyed by their label with "-" as separator, so the result comes out
                ' sorted by that label.
                ProcessedConnectionPortsSortedList.Add(ConnectionPort.DisplayedLabelV2(Nothing, True, "-"), ConnectionPort)
            Next
            For Each ConnectionPort As VeltaNoConnectionPort In ProcessedConnectionPortsSortedList.List
                List.Add(ConnectionPort)
            Next
            Return List
        Catch ex As Exception
            Return New List(Of VeltaNoObject)
        End Try
    End Function
    Private Function GetConnectedElementsFromLinkedOPRs() As List(Of VeltaNoObject)
        Dim List As New List(Of VeltaNoObject)
        Try
            If LinkedOPRs.Count = 0 Then Return List
            If ConnectionPoint Is Nothing Then Return List
            Dim ConnectedOPRConnectionPoints As New List(Of VeltaNoConnectionPoint)
            ' The whole OPR family is walked, not just direct links, gathering points connected to
            ' every other member's connection point into one list.
            For Each LinkedOPR As VeltaNoOPR In GetOPRFamily(Nothing).List
                If LinkedOPR Is Me Then Continue For
                If LinkedOPR.ConnectionPoint Is Nothing Then Continue For
                LinkedOPR.ConnectionPoint.GetConnectedConnectionPoints(Nothing, ConnectedOPRConnectionPoints, False, False)
            Next
            Dim ProcessedConnectionPorts As New VeltaNoDictionary
            If Not TopLevelParentGraphicalObject.ConnectionPointPositionList.ContainsKey(ConnectionPoint.Index(TopLevelParentGraphicalObject)) Then
                TopLevelParentGraphicalObject.ListConnectionPointsByPosition(TopLevelParentGraphicalObject.ConnectionPointList)
            End If
            Dim ConnectionsAtpeOPRelement As VeltaNoDictionary = TopLevelParentGraphicalObject.ConnectionPointPositionList.Item(ConnectionPoint.Index(TopLevelParentGraphicalObject))
            ' Ports reachable from this block's own sheet are collected here and then excluded
            ' below, so only ports found through other sheets remain.
            ConnectionPoint.GetGroupedConnections(ConnectionsAtpeOPRelement, Nothing, Nothing, Nothing, False, ProcessedConnectionPorts, False, False)
            Dim ProcessedConnectionPortsSortedList As New VeltaNoSortedDictionary
            For Each ConnectedPoint As VeltaNoConnectionPoint In ConnectedOPRConnectionPoints
                ' Points without a represented port, or whose port was already reached locally,
                ' are skipped.
                If ConnectedPoint.RepresentedConnectionPort Is Nothing Then Continue For
                If ProcessedConnectionPorts.ContainsKey(ConnectedPoint.RepresentedConnectionPort.ID) Then Continue For
                ProcessedConnectionPortsSortedList.Add(ConnectedPoint.RepresentedConnectionPort.DisplayedLabelV2(Nothing, True, "-"), ConnectedPoint.RepresentedConnectionPort)
            Next
            For Each ConnectionPort As VeltaNoConnectionPort In ProcessedConnectionPortsSortedList.List
                List.Add(ConnectionPort)
            Next
            Return List
        Catch ex As Exception
            Return New List(Of VeltaNoObject)
        End Try
    End Function
    ''' <summary>
    ''' Depth-first collection of every OPR reachable through links, using the dictionary as the
    ''' visited set keyed by ID.
    ''' </summary>
    Function GetOPRFamily(Optional ByVal AlreadyLinkedOPRs As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If AlreadyLinkedOPRs Is Nothing Then AlreadyLinkedOPRs = New VeltaNoDictionary
        ' Reaching an already visited OPR stops the recursion, e.g. with A linked to B and B
        ' linked back to A the walk adds A, then B, then stops at A.
        If AlreadyLinkedOPRs.ContainsKey(ID) Then Return AlreadyLinkedOPRs
        AlreadyLinkedOPRs.Add(Me, "")
        For Each LinkedOPR As VeltaNoOPR In LinkedOPRs.List
            ' Each recursive call returns the same growing dictionary, which is reassigned so
            ' later iterations keep the additions.
            AlreadyLinkedOPRs = LinkedOPR.GetOPRFamily(AlreadyLinkedOPRs)
        Next
        Return AlreadyLinkedOPRs
    End Function
    Public Overrides Sub RaiseEvent_ObjectChildrenChanged()
        ' The sheet position is reset before the base raises the event, so it is recalculated
        ' whenever children change.
        ResetSheetPositionValue()
        MyBase.RaiseEvent_ObjectChildrenChanged()
    End Sub

End Class
