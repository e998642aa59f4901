''' <summary>
''' Represents a connector pin work object as a graphical block on a drawing, and keeps that block
''' tied to one pin of one connector. When the block is pasted or created, JustGotPasted picks a
''' connector. It tries the root work object's CurrentConnector first, then connectors found above
''' the block, then a newly created connector, and finally the user's choice in an explorer. It then
''' links the block to that connector's next free pin, creating a pin if needed. Pins of a connector
''' with a non-blank FilePath are kept from deletion and relinking. Overlap and continuation queries
''' compare this block with blocks linked to sibling pins of the same connector, and Move and
''' DeleteObject clear cached values on those sibling blocks.
''' </summary>
Public Class VeltaNoGraphicalConnectorPin
    Inherits VeltaNoWorkBlock

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub
    ''' <summary>
    ''' The parent gets the child-added event only when FromDerivedClass is False, so a derived
    ''' class passing True must raise it itself.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal SubObjects As List(Of VeltaNoGraphicalObject), ByVal ContextGraphicalElement As VeltaNoGraphicalElement, Optional ByVal GraphicalBlockClassName As String = "Graphical connector pin", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional FromDerivedClass As Boolean = False, Optional ByVal ReferencePoint As System.Drawing.Point = Nothing)
        MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, "Connector pin", ReferencePoint)
        If FromDerivedClass = False Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    ''' <summary>
    ''' Returns Nothing when no work object is represented or when it is not a connector pin; most
    ''' members below stop early in that case.
    ''' </summary>
    Public ReadOnly Property RepresentedPin As VeltaNoConnectorPin
        Get
            Return TryCast(RepresentedWorkObject, VeltaNoConnectorPin)
        End Get
    End Property

    ''' <summary>
    ''' Uses the pin's own paste index only when the pin already sits under a connector; a loose
    ''' pin, no pin, or any exception while reading them falls back to the base index.
    ''' </summary>
    Public Overrides ReadOnly Property GroupPasteIndex As Integer
        Get
            Try
                If RepresentedPin Is Nothing OrElse RepresentedPin.ParentConnector Is Nothing Then
                    Return MyBase.GroupPasteIndex
                Else
                    Return RepresentedPin.GroupPasteIndex
                End If
            Catch ex As Exception
                Return MyBase.GroupPasteIndex
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The guards run in order before any connector is chosen, and each exit leaves the block
    ''' untouched. Only a block with connection point groups and no represented pin goes on to be
    ''' linked.
    ''' </summary>
    Public Overrides Sub JustGotPasted(ByVal PastedObjects As List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional FromCut As Boolean = False)
        If IsInLibrary Then Exit Sub 'Possible pitfall here. This can make serious troubles. For pins case, it only happens during the library assembling process.

        If ConnectionPointGroups.Count = 0 Then Exit Sub 'Case where pin was deleted graphicall by user (if a pin is deleted on terminal side, it gets renumbered and this is called as some point)

        If RepresentedPin IsNot Nothing Then 'Case when a work object got renumbered, and was temporarily added. This work object should not be linkable.
            Exit Sub
        End If

        ' CurrentConnector is stored on the root work object, so successive pasted pins go to the
        ' same connector until another one is chosen.
        Dim AssignedConnector As VeltaNoConnector = RootWorkObject.CurrentConnector
        If AssignedConnector Is Nothing Then
            ' Only the zero case acts: if ancestors hold one or more connectors, AssignedConnector
            ' stays Nothing and the user is asked to choose below.
            Dim HigherUpConnectors As VeltaNoDictionary = GetNextHigherUpConnectors()
            Select Case HigherUpConnectors.Count
                Case 0 'Temporary solution. If no connector is available, a new one is created.
                    RootWorkObject.CurrentConnector = TryCast(VeltaNoWorkObject.CreateNewWorkObject(RootWorkObject, "Connector", Nothing, False), VeltaNoConnector)
                    AssignedConnector = RootWorkObject.CurrentConnector
            End Select
        End If

        ' Holding Shift forces the explorer even when a connector is already known; the
        ' explanatory message appears only when no connector was found.
        Dim ShiftPressed As Boolean = My.Computer.Keyboard.ShiftKeyDown
        Dim SpecifyConnectorPin As VeltaNoConnectorPin = Nothing
        If AssignedConnector Is Nothing Or ShiftPressed Then
            If Not ShiftPressed Then Session.ShowMessage("The following dialog box will allow you to select the connector to which this pin(s) will be assigned to.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            ' The explorer is filtered by the root class's "All Connectors" query when that key
            ' exists; otherwise ConnectorsQuery stays Nothing.
            Dim AllClassesQueries As Dictionary(Of String, VeltaNoExplorerQuery) = RootWorkObject.Class.AllClassQueries(Nothing)
            Dim ConnectorsQuery As VeltaNoExplorerQuery = Nothing
            If AllClassesQueries.ContainsKey("All Connectors") Then ConnectorsQuery = AllClassesQueries("All Connectors")
            Dim SelectedObjects As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(RootWorkObject, VeltaNoInterfaces.VeltaNoViewSetups.GridAndTabs, VeltaNoInterfaces.TreeViewSetups.BrowserElement, "", ConnectorsQuery, True, "", False, False, False, False)
            ' Cancelling or choosing nothing deletes this block, so a pasted pin never stays
            ' unlinked.
            If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then
                DeleteObject(True, True, False, False)
                Exit Sub
            End If
            ' Only the first selected object is used. It may be a whole connector or one specific
            ' pin, and any other class deletes the block.
            Dim SelectedWorkObject As VeltaNoWorkObject = TryCast(SelectedObjects(0), VeltaNoWorkObject)
            Select Case True
                ' Select Case True takes the first class test that passes, so a connector match
                ' wins over a pin match.
                Case SelectedWorkObject.Class.IsSubClassOf("Connector", True)
                    AssignedConnector = TryCast(SelectedWorkObject, VeltaNoConnector)
                Case SelectedWorkObject.Class.IsSubClassOf("Connector pin", True)
                    ' Clearing AssignedConnector makes the final Select link the chosen pin
                    ' directly instead of picking a free pin.
                    SpecifyConnectorPin = TryCast(SelectedWorkObject, VeltaNoConnectorPin)
                    If SpecifyConnectorPin IsNot Nothing Then
                        AssignedConnector = Nothing
                    End If
                Case Else
                    DeleteObject(True, True, False, False)
                    Exit Sub
            End Select
        End If
        ' A connector takes its next free pin, creating one if needed, and becomes the root's
        ' CurrentConnector for later pastes; a chosen pin is linked as it is.
        Select Case True
            Case AssignedConnector IsNot Nothing
                LinkToConnectorPin(AssignedConnector, True)
                RootWorkObject.CurrentConnector = AssignedConnector
            Case SpecifyConnectorPin IsNot Nothing
                LinkWithWorkObject(SpecifyConnectorPin, True, False, False)
        End Select
    End Sub

    ''' <summary>
    ''' Asks the connector for its next available pin. If there is none and CreateNewIfNeeded is
    ''' True, it creates a new "Connector pin" under the connector, then links this block to the
    ''' pin. Any exception is swallowed, so the caller gets whatever pin was reached, possibly
    ''' Nothing.
    ''' </summary>
    Private Function LinkToConnectorPin(ByVal ParentConnector As VeltaNoConnector, Optional ByVal CreateNewIfNeeded As Boolean = False) As VeltaNoConnectorPin
        Dim AvailablePin As VeltaNoConnectorPin = Nothing
        Try
            AvailablePin = ParentConnector.GetNextAvailablePin

            If AvailablePin Is Nothing AndAlso CreateNewIfNeeded Then
                AvailablePin = TryCast(VeltaNoWorkObject.CreateNewWorkObject(ParentConnector, "Connector pin", Me, True), VeltaNoConnectorPin)

            End If
            If AvailablePin IsNot Nothing Then LinkWithWorkObject(AvailablePin, True, False, False)
        Catch ex As Exception

        End Try
        Return AvailablePin
    End Function
    ''' <summary>
    ''' Walks up from the parent work object and returns the location children of the nearest
    ''' ancestor that has any; the list is empty if no ancestor has one.
    ''' </summary>
    Private Function GetNextHigherUpLocations() As List(Of VeltaNoLocation)
        Dim Results As New List(Of VeltaNoLocation)
        Dim CurrentWorkObject As VeltaNoWorkObject = ParentWorkObject
        While CurrentWorkObject IsNot Nothing
            For Each DescendentWorkObject As VeltaNoWorkObject In CurrentWorkObject.ChildrenWorkObjects.List
                Dim ChildLocation As VeltaNoLocation = TryCast(DescendentWorkObject, VeltaNoLocation)
                If ChildLocation IsNot Nothing Then Results.Add(ChildLocation)
            Next
            If Results.Count > 0 Then Exit While
            CurrentWorkObject = CurrentWorkObject.ParentWorkObject
        End While

        Return Results
    End Function
    ''' <summary>
    ''' Same upward walk for connectors, collected as dictionary keys with blank values. For
    ''' example, a parent with no connectors and a grandparent with two gives those two, and the
    ''' walk stops there.
    ''' </summary>
    Private Function GetNextHigherUpConnectors() As VeltaNoDictionary
        Dim Results As New VeltaNoDictionary
        Dim CurrentWorkObject As VeltaNoWorkObject = ParentWorkObject
        While CurrentWorkObject IsNot Nothing
            For Each DescendantConnector As VeltaNoConnector In CurrentWorkObject.ChildrenConnectors.List
                Results.Add(DescendantConnector, "")
            Next
            If Results.Count > 0 Then Exit While
            CurrentWorkObject = CurrentWorkObject.ParentWorkObject
        End While

        Return Results
    End Function
    ''' <summary>
    ''' Looks exactly two levels down from the root work object: terminal strips that are direct
    ''' children of locations that are direct children of the root. Returns an empty list when there
    ''' is no root.
    ''' </summary>
    Private Function GetRootObjectTerminalStrips() As List(Of VeltaNoTerminalStrip)
        Dim Results As New List(Of VeltaNoTerminalStrip)
        If RootWorkObject Is Nothing Then Return Results
        For Each DescendentWorkObject As VeltaNoWorkObject In RootWorkObject.ChildrenWorkObjects.List
            Dim ChildLocation As VeltaNoLocation = TryCast(DescendentWorkObject, VeltaNoLocation)
            If ChildLocation IsNot Nothing Then
                For Each DirectLocationChildWorkObject As VeltaNoWorkObject In ChildLocation.ChildrenWorkObjects.List
                    Dim ChildTerminalStrip As VeltaNoTerminalStrip = TryCast(DirectLocationChildWorkObject, VeltaNoTerminalStrip)
                    If ChildTerminalStrip IsNot Nothing Then Results.Add(ChildTerminalStrip)
                Next
            End If
        Next
        Return Results
    End Function

    ''' <summary>
    ''' Builds the "Pin" group from two connection points one grid step left and right of the
    ''' origin, so a GridStep of 10 gives points at (-10,0) and (10,0). Grouping them first makes
    ''' ConnectionPointGroups non-empty, so JustGotPasted gets past its group-count guard.
    ''' </summary>
    Private Function InitialiseNewGraphicalConnectorPin() As VeltaNoWorkObject
        Dim ConnectionPointsGroup As New VeltaNoConnectionPointGroup(Me, "Pin", False, False, False)
        Dim ConnectionPointA As New VeltaNoConnectionPoint(Me, -Environment(True).GridStep, 0, False, False, False, False)
        Dim ConnectionPointB As New VeltaNoConnectionPoint(Me, Environment(True).GridStep, 0, False, False, False, False)
        ConnectionPointA.LinkWith(ConnectionPointsGroup, "GroupedIn", Nothing, True)
        ConnectionPointB.LinkWith(ConnectionPointsGroup, "GroupedIn", Nothing, True)


        JustGotPasted(New List(Of VeltaNoObject), False, False) 'Supposed to force a a connector then connector pin selection.

        ' Stays Nothing when the connector or pin choice was cancelled and no pin got linked.
        Return RepresentedPin
    End Function

    ''' <summary>
    ''' Ignores both arguments; every call goes through the same initialisation and user selection.
    ''' </summary>
    Public Overrides Function CreateWorkObjectIfNeeded(ByVal ParentWorkObject As VeltaNoWorkObject, Optional ByVal ResetLinkToWorkObject As Boolean = False) As VeltaNoWorkObject
        Return InitialiseNewGraphicalConnectorPin()
    End Function

    ''' <summary>
    ''' After the block, the represented pin is copied too and added to the clipboard's secondary
    ''' objects, so the pin travels with the block.
    ''' </summary>
    Public Overrides Sub Copy(Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False)
        Session.ClipBoard.Copy(Me, False, ClearCopiedObjectList, ForceCTRLPressed)
        Dim CopiedPin As VeltaNoConnectorPin = RepresentedPin
        If CopiedPin IsNot Nothing Then
            CopiedPin.Copy(False, True)
            Session.ClipBoard.SecondaryObjects.Add(CopiedPin)
        End If
    End Sub

    Public Overrides Sub DeleteRepresentedWorkObject(ByVal CurrentlyLinkedWorkObject As VeltaNoWorkObject, ByVal RaiseRefresh As Boolean, Optional ByVal ConfirmationMessage As Boolean = True)
        If RootWorkObject IsNot Nothing AndAlso RootWorkObject.ModifyBuiltSystem Then Exit Sub 'Case when deleting all children objects of work (as last action before deleting the work itself)

        ' Pins under a connector with a non-blank FilePath are returned from early; every other
        ' case goes to the base deletion.
        If RepresentedPin IsNot Nothing Then
            If RepresentedPin.ParentConnector IsNot Nothing AndAlso RepresentedPin.ParentConnector.FilePath.Trim <> "" Then
                Exit Sub 'Work object should not be deleted. These are parts of imported connector definitions.
            End If
        End If

        MyBase.DeleteRepresentedWorkObject(CurrentlyLinkedWorkObject, RaiseRefresh, ConfirmationMessage)
    End Sub

    ''' <summary>
    ''' With the two points made in InitialiseNewGraphicalConnectorPin, this returns the opposite
    ''' end; it returns Nothing if no other point exists.
    ''' </summary>
    Public Function GetOtherConnectionPoint(ByVal SourceConnectionPoint As VeltaNoConnectionPoint) As VeltaNoConnectionPoint
        For Each CP As VeltaNoConnectionPoint In ConnectionPoints.List
            If CP Is SourceConnectionPoint = False Then
                Return CP
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' "Explore connector" is always added. The renumbering tab appears only for a pin under a
    ''' connector, and its call targets that connector rather than this block.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        Dim RibTab As VeltaNoRibbonTab
        Dim RibGroup As VeltaNoRibbonTabSection

        RibTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        RibGroup = RibTab.GetOrCreateSection("OpenView", "")
        RibGroup.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "ExploreConnector", VeltaNoRibbonItem.Sizes.Large, "Explore connector", Me, "ExploreConnector", True, False, Nothing, False, "")

        If RepresentedPin IsNot Nothing AndAlso RepresentedPin.ParentConnector IsNot Nothing Then
            RibTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")
            RibTab.MaxLargeItemsPerColumn = 1
            RibGroup = RibTab.GetOrCreateSection("Connectors pin renumbering", "")
            Dim RibItem As VeltaNoRibbonItem = RibGroup.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, "RenumberConnectorPins", VeltaNoRibbonItem.Sizes.Large, "Renumber connector pins", RepresentedPin.ParentConnector, "RenumberConnectorPins", False, False, Nothing, False, "")
        End If

        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' ExploreConnector and cstNavigate are handled here; every other call, the connector's
    ''' renumbering included, goes to the base class.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case "ExploreConnector"
                ExploreConnector()
            Case cstNavigate
                NavigateToConnectorPins()
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select
    End Sub

    Private Sub NavigateToConnectorPins()
        If RepresentedPin IsNot Nothing AndAlso RepresentedPin.ParentConnector IsNot Nothing Then
            RepresentedPin.ParentConnector.Navigate(Nothing)
        End If
    End Sub
    Private Sub ExploreConnector()
        If RepresentedPin Is Nothing Then Exit Sub
        If RepresentedPin.ParentConnector Is Nothing Then Exit Sub
        RepresentedPin.ParentConnector.Explore("")
    End Sub

    ''' <summary>
    ''' When the target block represents a connector, this block takes that connector's next free
    ''' pin, creating one if needed, and the base link is skipped; any other block uses the base
    ''' link.
    ''' </summary>
    Public Overrides Sub LinkWithGraphicalBlock(ByVal GraphicalBlockBlockToLinkWith As VeltaNoGraphicalBlock)
        Dim SpecifiedLinkAlreadyMade As Boolean = False
        Dim AsWorkBlock As VeltaNoWorkBlock = TryCast(GraphicalBlockBlockToLinkWith, VeltaNoWorkBlock)
        If AsWorkBlock IsNot Nothing Then
            Dim AsConnector As VeltaNoConnector = TryCast(AsWorkBlock.RepresentedWorkObject, VeltaNoConnector)
            If AsConnector IsNot Nothing Then
                LinkToConnectorPin(AsConnector, True)
                SpecifiedLinkAlreadyMade = True
            End If
        End If

        If SpecifiedLinkAlreadyMade = False Then MyBase.LinkWithGraphicalBlock(GraphicalBlockBlockToLinkWith)
    End Sub

    ''' <summary>
    ''' With no target, the user chooses from an explorer over RootObject filtered by "All
    ''' Connectors". Cancelling deletes the block only if it does not yet represent a work object.
    ''' </summary>
    Public Overrides Function LinkWithWorkObject(Optional ByVal WorkObjectToLinkTo As VeltaNoWorkObject = Nothing, Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal TopMostWorkObjectOnly As Boolean = False, Optional ByVal SkipWorkObjectDeletion As Boolean = False) As VeltaNoRelationalLink

        If WorkObjectToLinkTo Is Nothing Then
            Dim ConnectorsQuery As VeltaNoExplorerQuery = Nothing
            If RootObject.ExplorerQueries(Nothing).ContainsKey("All Connectors") Then ConnectorsQuery = RootObject.ExplorerQueries(Nothing)("All Connectors")
            Dim SelectedObjects As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(RootObject, VeltaNoInterfaces.VeltaNoViewSetups.GridAndTabs, VeltaNoInterfaces.TreeViewSetups.BrowserElement, "", ConnectorsQuery, True, "", False, False, False, False)
            If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then
                'If New connection then launching explorers and cancelled => delete block
                If RepresentedWorkObject Is Nothing Then DeleteObject(True, True, False, False)
                Return Nothing
            End If
            WorkObjectToLinkTo = TryCast(SelectedObjects(0), VeltaNoWorkObject)
        End If

        'If Pin comes from connector definition, then it should not be changed. => prevent link to new work object.
        If RepresentedPin IsNot Nothing Then
            ' For a file-backed connector's pin, SkipWorkObjectDeletion is forced to True whatever
            ' the caller passed.
            If RepresentedPin.ParentConnector IsNot Nothing AndAlso RepresentedPin.ParentConnector.FilePath.Trim <> "" Then SkipWorkObjectDeletion = True
        End If
        ' A pin target goes to the base link and its result is returned. A connector target links
        ' its next free pin without creating one. Both that case and any other object return
        ' Nothing.
        Dim AsConnectorPin As VeltaNoConnectorPin = TryCast(WorkObjectToLinkTo, VeltaNoConnectorPin)
        If AsConnectorPin IsNot Nothing Then
            Return MyBase.LinkWithWorkObject(WorkObjectToLinkTo, RaiseRefresh, TopMostWorkObjectOnly, SkipWorkObjectDeletion)
        Else
            Dim AsConnector As VeltaNoConnector = TryCast(WorkObjectToLinkTo, VeltaNoConnector)
            If AsConnector IsNot Nothing Then
                LinkToConnectorPin(AsConnector, False)
            End If
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Cases compare against upper-cased names, so BaseQuery must arrive in upper case to match. A
    ''' True result writes cstVeltaNoTRUE and False writes cstVeltaNoFALSE.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim ValueToReturn As Boolean = True
        Select Case BaseQuery
            Case "PinOverlap".ToUpper
                If PinOverlap(QueryParameters.Direction) = ValueToReturn Then
                    QueryResult(True) = cstVeltaNoTRUE
                Else
                    QueryResult(True) = cstVeltaNoFALSE
                End If
            Case "ShouldShowConnectorContinues".ToUpper
                If ShouldShowConnectorContinues() = ValueToReturn Then
                    QueryResult(True) = cstVeltaNoTRUE
                Else
                    QueryResult(True) = cstVeltaNoFALSE
                End If
            Case Else
                Return MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    ''' <summary>
    ''' Places a test point 2 units outside this block's displayed area, centred horizontally: below
    ''' Bottom for "UP" and above Top for "DOWN". For example, Left 100, Width 40 and Bottom 60 give
    ''' (120, 62) for "UP". Returns True if a block linked to any pin of the same connector contains
    ''' that point.
    ''' </summary>
    Private Function PinOverlap(Optional ByVal Direction As String = "") As Boolean
        If ParentGraphicalObject Is Nothing Then Return False

        If RepresentedPin Is Nothing Then Return False
        Dim ParentConnector As VeltaNoConnector = RepresentedPin.ParentConnector
        If ParentConnector Is Nothing Then Return False

        Dim PinTestPoint As Point
        Select Case Direction.Trim.ToUpper
            Case ""
                Return False
            Case "UP"
                PinTestPoint = New Point(CInt(DisplayedArea.Width / 2) + DisplayedArea.Left, DisplayedArea.Bottom + 2)
            Case "DOWN"
                PinTestPoint = New Point(CInt(DisplayedArea.Width / 2) + DisplayedArea.Left, DisplayedArea.Top - 2)
        End Select

        ' The indexed default property gives this block's offset within its top-level parent,
        ' which moves the test point into that parent's coordinates.
        PinTestPoint.Offset(Me(TopLevelParentGraphicalObject, False, True, 0))

        For Each OtherPin As VeltaNoConnectorPin In ParentConnector.ChildrenPins.List
            For Each ConnectedWorkBlock As VeltaNoWorkBlock In OtherPin.LinkedWorkBlocks.List
                Dim ConnectedGraphicalPin As VeltaNoGraphicalConnectorPin = TryCast(ConnectedWorkBlock, VeltaNoGraphicalConnectorPin)
                If ConnectedGraphicalPin IsNot Nothing Then
                    ' Only blocks under the same top-level parent are compared, because only their
                    ' offset areas share one coordinate frame.
                    If TopLevelParentGraphicalObject Is ConnectedGraphicalPin.TopLevelParentGraphicalObject Then
                        Dim OtherPinDisplayArea As Rectangle = ConnectedWorkBlock.DisplayedArea
                        OtherPinDisplayArea.Offset(ConnectedWorkBlock(ConnectedWorkBlock.TopLevelParentGraphicalObject, False, True, 0))
                        If OtherPinDisplayArea.Contains(PinTestPoint) Then Return True
                    End If
                End If
            Next
        Next


        Return False
    End Function

    ''' <summary>
    ''' Returns True when nothing of this connector lies directly below this block and at least one
    ''' other block of the same connector also has nothing below it.
    ''' </summary>
    Private Function ShouldShowConnectorContinues() As Boolean
        If ParentGraphicalObject Is Nothing Then Return False

        If RepresentedPin Is Nothing Then Return False
        Dim ParentConnector As VeltaNoConnector = RepresentedPin.ParentConnector
        If ParentConnector Is Nothing Then Return False

        If PinOverlap(cstDownDirection) Then Return False 'If a continuing pin is in the same block, this does not constitue a continuation

        'Since the pin does not overlap, now, connector continuation will be shown if its linked block to another connector pin with same GraphicalMasterLocation, and same TopLevelParentGraphicalObject, but where this pin does not overlap.
        For Each OtherPin As VeltaNoConnectorPin In ParentConnector.ChildrenPins.List
            For Each ConnectedWorkBlock As VeltaNoWorkBlock In OtherPin.LinkedWorkBlocks.List
                Dim ConnectedGraphicalPin As VeltaNoGraphicalConnectorPin = TryCast(ConnectedWorkBlock, VeltaNoGraphicalConnectorPin)
                If ConnectedGraphicalPin IsNot Nothing Then
                    If ConnectedGraphicalPin IsNot Me AndAlso
                        ConnectedGraphicalPin.PinOverlap(cstDownDirection) = False Then Return True
                End If
            Next
        Next

        Return False
    End Function

    ''' <summary>
    ''' Moves through the base first, then clears cached values on every other block linked to a pin
    ''' of the same connector, passing one shared UpdatedWorkObjects set to each call.
    ''' </summary>
    Public Overrides Sub Move(ByVal Context As VeltaNoDictionary, ByVal InputRelativeDelta As System.Drawing.Point, ByVal ZoomRatio As Single, ByVal SnapStatus As GridSnapStatuses, Optional ByVal MovedObjects As VeltaNoDictionary = Nothing, Optional ByVal ParentMove As Boolean = False, Optional ByVal MustRaiserefresh As Boolean = True)
        MyBase.Move(Context, InputRelativeDelta, ZoomRatio, SnapStatus, MovedObjects, ParentMove, MustRaiserefresh)
        If ParentGraphicalObject Is Nothing Then Exit Sub

        If RepresentedPin Is Nothing Then Exit Sub
        Dim ParentConnector As VeltaNoConnector = RepresentedPin.ParentConnector
        If ParentConnector Is Nothing Then Exit Sub

        Dim UpdatedWorkObjects As New HashSet(Of String)

        For Each OtherPin As VeltaNoConnectorPin In ParentConnector.ChildrenPins.List
            For Each ConnectedWorkBlock As VeltaNoWorkBlock In OtherPin.LinkedWorkBlocks.List
                Dim ConnectedGraphicalPin As VeltaNoGraphicalConnectorPin = TryCast(ConnectedWorkBlock, VeltaNoGraphicalConnectorPin)
                If ConnectedGraphicalPin IsNot Nothing Then
                    If ConnectedGraphicalPin Is Me = False Then
                        ConnectedGraphicalPin.ResetCashedValues(True, UpdatedWorkObjects)
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Deletes through the base first, then, if the block still has a graphical parent and a pin
    ''' under a connector, clears cached values on the other blocks of that connector.
    ''' </summary>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)
        MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)
        If ParentGraphicalObject Is Nothing Then Exit Sub

        If RepresentedPin Is Nothing Then Exit Sub
        Dim ParentConnector As VeltaNoConnector = RepresentedPin.ParentConnector
        If ParentConnector Is Nothing Then Exit Sub

        Dim UpdatedWorkObjects As New HashSet(Of String)

        For Each OtherPin As VeltaNoConnectorPin In ParentConnector.ChildrenPins.List
            For Each ConnectedWorkBlock As VeltaNoWorkBlock In OtherPin.LinkedWorkBlocks.List
                Dim ConnectedGraphicalPin As VeltaNoGraphicalConnectorPin = TryCast(ConnectedWorkBlock, VeltaNoGraphicalConnectorPin)
                If ConnectedGraphicalPin IsNot Nothing Then
                    If ConnectedGraphicalPin Is Me = False Then
                        ConnectedGraphicalPin.ResetCashedValues(True, UpdatedWorkObjects)
                    End If
                End If
            Next
        Next
    End Sub

End Class
