' Shows a PLC I-O channel as a graphical block. It finds the block's "PLC IO" connection point
' group and the channel that group represents, and caches both until ResetCashedValues clears
' them. AssignAndGenerateIO lets the user pick an unassigned I-O from the root work object and
' copies its info into the represented channel. It then asks the parent work block to generate a
' rung at the group's highest connection point. MatchWithAssociatedIO rebuilds the block's
' connection points from a template channel, copying the first connection point block for each
' extra port. Pasting links the block with a work object and deletes the block when nothing ends
' up linked.
Imports System.Drawing

Public Class VeltaNoGraphicalIO
    Inherits VeltaNoWorkBlock

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' The fixed class "PLC IO" and True are forwarded to the base constructor. The parent's
    ''' child-added event is raised here only when FromDerivedClass is False, so Parent must not be
    ''' Nothing in that case.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject, ByVal SubObjects As List(Of VeltaNoGraphicalObject), ByVal ContextGraphicalElement As VeltaNoGraphicalElement, Optional ByVal GraphicalBlockClassName As String = "Graphical I-O", Optional ByVal IsSystem As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal FromDerivedClass As Boolean = False, Optional ByVal ReferencePoint As Drawing.Point = Nothing)
        MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, "PLC IO", ReferencePoint, _
                   Nothing)
        If Not FromDerivedClass Then Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub


    ''' <summary>
    ''' Lazily takes the first group whose class passes IsSubClassOf("PLC IO", True) and caches it
    ''' until ResetCashedValues. When no group matches, Nothing is not cached, so the search runs
    ''' again on every access.
    ''' </summary>
    Public ReadOnly Property IOConnectionPointGroup As VeltaNoConnectionPointGroup
        Get
            If _CashedIOConnectionPointGroup Is Nothing Then
                For Each SubConnectionPointGroup As VeltaNoConnectionPointGroup In ConnectionPointGroups.List
                    If SubConnectionPointGroup.Class.IsSubClassOf("PLC IO", True) Then
                        _CashedIOConnectionPointGroup = SubConnectionPointGroup
                        Exit For
                    End If
                Next
            End If
            Return _CashedIOConnectionPointGroup
        End Get
    End Property
    Private _CashedIOConnectionPointGroup As VeltaNoConnectionPointGroup

    ''' <summary>
    ''' Built on IOConnectionPointGroup and kept only when the group's represented port group is a
    ''' VeltaNoPLCIO. A Nothing result is not cached, so later reads retry.
    ''' </summary>
    Public ReadOnly Property RepresentedChannel As VeltaNoPLCIO
        Get
            If _CashedRepresentedChannel Is Nothing Then
                If IOConnectionPointGroup IsNot Nothing Then _CashedRepresentedChannel = TryCast(IOConnectionPointGroup.RepresentedConnectionPortGroup, VeltaNoPLCIO)
            End If
            Return _CashedRepresentedChannel
        End Get
    End Property
    Private _CashedRepresentedChannel As VeltaNoPLCIO = Nothing

    ''' <summary>
    ''' Nothing when the parent graphical block is not a PLC module.
    ''' </summary>
    Public ReadOnly Property ParentGraphicalPLCModule As VeltaNoGraphicalPLCModule
        Get
            Return TryCast(ParentGraphicalBlock, VeltaNoGraphicalPLCModule)
        End Get
    End Property

    ''' <summary>
    ''' Any viewer status above -1 for "AssignIOsToModule" aborts before anything else. The rung is
    ''' generated whenever AssignIO returns True. That includes the case where no unassigned I-O
    ''' existed or the pick was rejected for its type, so a rung can be produced without a new
    ''' assignment.
    ''' </summary>
    Public Sub AssignAndGenerateIO(ByVal CurrentLibrary As VeltaNoLibrary)
        If Session.GetViewerStatusForFunctionCall("AssignIOsToModule", False, 1) > -1 Then Exit Sub
        If RepresentedChannel Is Nothing Then Exit Sub
        If AssignIO() = True Then
            'generate the template rung
            Dim DefaultConnection As VeltaNoConnection = CurrentLibrary.DefaultConnection
            ' A default connection is required, but a Nothing terminal symbol is passed on as it
            ' is.
            If DefaultConnection Is Nothing Then Exit Sub
            Dim DefaultTerminalSymbol As VeltaNoGraphicalTerminalJunction = CurrentLibrary.DefaultTerminalSymbol
            ParentWorkBlock.GenerateRungForConnectionPoint(IOConnectionPointGroup.GetHighestConnectionPoint(), DefaultConnection, DefaultTerminalSymbol)
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when a prerequisite is missing (channel, its parent work object, root
    ''' work object, selection query), when the viewer status blocks it, or when the explorer
    ''' selection is empty. Every other path returns True, whether or not an I-O was copied.
    ''' </summary>
    Private Function AssignIO() As Boolean

        If RepresentedChannel Is Nothing Then Return False
        If Session.GetViewerStatusForFunctionCall("AssignExistingIOs", False, 1) > -1 Then Return False
        If RepresentedChannel.ParentWorkObject Is Nothing Then Return False
        If RootWorkObject Is Nothing Then Return False

        ' The explorer is shown only when the root reports unassigned I-Os of kind "I-O". With
        ' none, the method goes straight to True.
        If RootWorkObject.UnassignedIOs("I-O").Count > 0 Then
            Dim SelectionQuery As VeltaNoExplorerQuery = RepresentedChannel.ParentWorkObject.IOSelectionQuery
            If SelectionQuery Is Nothing Then Return False
            'select IO to assign
            Dim Selection As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(RootWorkObject, 0, 2, "", SelectionQuery, True, "", False, False, False, False)
            If Selection Is Nothing OrElse Selection.Count = 0 Then Return False
            ' Only the first selected object is considered. A selection that is not a VeltaNoPLCIO
            ' is ignored, and the method still returns True.
            Dim SelectedIO As VeltaNoPLCIO = TryCast(Selection(0), VeltaNoPLCIO)
            ' The copy and deletion happen only when this block's I-O group class passes
            ' IsSubClassOf for the selected I-O's type. A type mismatch leaves the channel
            ' unchanged.
            If SelectedIO IsNot Nothing Then
                'check if the selected io is a channel of the type I represent
                If IOConnectionPointGroup.Class.IsSubClassOf(SelectedIO.Type, True) = True Then
                    'copy info in me
                    RepresentedChannel.CopyIOInfo(SelectedIO)
                    'delete assigned IO from possible future I-O assignations by deleting the port group which only work is to represent IO
                    DirectCast(SelectedIO, VeltaNoConnectionPortGroup).DeleteObject(True, False, False, False)
                End If
            End If
        End If
        Return True
    End Function


    ''' <summary>
    ''' The local caches are cleared only after the base reset succeeds. A False from the base is
    ''' passed on and leaves these caches untouched, so both properties recompute on their next read
    ''' only after a successful reset.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False
        _CashedRepresentedChannel = Nothing
        _CashedIOConnectionPointGroup = Nothing
        Return True
    End Function

    Public Overrides Sub Move(ByVal Context As VeltaNoDictionary, ByVal InputRelativeDelta As System.Drawing.Point, ByVal ZoomRatio As Single, ByVal SnapStatus As VeltaNoGraphicalElement.GridSnapStatuses, Optional ByVal MovedObjects As VeltaNoDictionary = Nothing, Optional ByVal ParentMove As Boolean = False, Optional ByVal MustRaiserefresh As Boolean = True)
        ' The parent's caches are reset non-recursively after the base move has applied the new
        ' position.
        MyBase.Move(Context, InputRelativeDelta, ZoomRatio, SnapStatus, MovedObjects, ParentMove, MustRaiserefresh)
        'reset the cashed values of the parent module so that the order is updated
        Parent(False).ResetCashedValues(False, Nothing)
        'update the sheet area icause the move may put the icon out of bounds
        If ParentGraphicalElement IsNot Nothing Then
            Dim DisplayedArea As Rectangle = ParentGraphicalElement.DisplayedArea
        End If
    End Sub

    ''' <summary>
    ''' The first child that is a connection point block serves as the template. Without one, only
    ''' the first connection point's label is synced. Otherwise the I-O group is reused or replaced
    ''' through SetConnectionPointGroup and its FlowThrough is copied from the template channel.
    ''' Each template port without a linked connection point then gets a block: port 0 reuses the
    ''' template block, and later ports get a pasted copy. Ports that are already linked are
    ''' skipped.
    ''' </summary>
    Public Sub MatchWithAssociatedIO(ByVal TemplateChannel As VeltaNoConnectionPortGroup)
        If ParentWorkBlock Is Nothing Then Exit Sub
        Dim TemplateConnectionPointBlock As VeltaNoConnectionPointBlock = Nothing
        For Each GraphicalObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
            TemplateConnectionPointBlock = TryCast(GraphicalObject, VeltaNoConnectionPointBlock)
            If TemplateConnectionPointBlock IsNot Nothing Then Exit For
        Next
        If TemplateConnectionPointBlock Is Nothing Then
            SyncFirstConnectionPointOnly(TemplateChannel)
            Exit Sub
        End If
        Dim ConnectionPointGroup As VeltaNoConnectionPointGroup = SetConnectionPointGroup(TemplateChannel)
        If ConnectionPointGroup Is Nothing Then Exit Sub
        ConnectionPointGroup.FlowThrough = TemplateChannel.FlowThrough
        ' With no current library or IEEE symbols, copies are stacked upward by decreasing Y. Any
        ' other standard spreads them to the right by increasing X.
        If True = (Session.CurrentLibrary Is Nothing) OrElse True = (Session.CurrentLibrary.SymbolStandard = VeltaNoLibrary.SymbolStandards.IEEE) Then
            'increment the y position
            Dim UsedYPosition = TemplateConnectionPointBlock.StoredPosition.Y
            For ConnectionPortIndex As Integer = 0 To TemplateChannel.GroupedConnectionPorts.Count - 1
                Dim TemplateConnectionPort As VeltaNoConnectionPort = DirectCast(TemplateChannel.GroupedConnectionPorts.List(ConnectionPortIndex), VeltaNoConnectionPort)
                Dim LinkedConnectionPointBlock As VeltaNoConnectionPointBlock = Nothing
                If TemplateConnectionPort.LinkedConnectionPoint Is Nothing Then
                    If ConnectionPortIndex > 0 Then
                        'create and link a child connection point to the connection point group
                        TemplateConnectionPointBlock.InternalCopy()
                        ' The copy made just above is pasted into this block, and the first pasted
                        ' object becomes the new connection point block. If the paste returns
                        ' nothing, this port gets no block and the Y cursor stays where it was.
                        Dim PastedObjects As List(Of VeltaNoObject) = Paste(True, True, True, Nothing)
                        If PastedObjects IsNot Nothing AndAlso PastedObjects.Count > 0 Then
                            LinkedConnectionPointBlock = TryCast(PastedObjects(0), VeltaNoConnectionPointBlock)
                            'position it
                            LinkedConnectionPointBlock.StoredPosition = New Point(LinkedConnectionPointBlock.StoredPosition.X, UsedYPosition - ParentWorkBlock.ChannelAutoCreationSpacing * Environment(True).GridStep)
                            UsedYPosition = LinkedConnectionPointBlock.StoredPosition.Y
                        End If
                    Else
                        LinkedConnectionPointBlock = TemplateConnectionPointBlock
                    End If
                Else
                    'do nothing
                End If
                ' Reached with Nothing when the port was already linked or the paste produced no
                ' block.
                If LinkedConnectionPointBlock Is Nothing Then Continue For
                'Link the Linked connection point block with the connection point group
                LinkedConnectionPointBlock.Position.LinkWith(ConnectionPointGroup, "GroupedIn", Nothing, True)
                'rename the new connection point block so that it points to the new connection port
                LinkedConnectionPointBlock.ChildConnectionPoint.SyncDefaultLabelWithConnectionPortID(TemplateConnectionPort)
            Next
        Else 'change the x position instead
            'increment the x position
            Dim UsedXPosition = TemplateConnectionPointBlock.StoredPosition.X
            ' Same walk as the vertical branch, except each copy keeps its own Y and moves right
            ' of the previous block.
            For ConnectionPortIndex As Integer = 0 To TemplateChannel.GroupedConnectionPorts.Count - 1
                Dim TemplateConnectionPort As VeltaNoConnectionPort = DirectCast(TemplateChannel.GroupedConnectionPorts.List(ConnectionPortIndex), VeltaNoConnectionPort)
                Dim LinkedConnectionPointBlock As VeltaNoConnectionPointBlock = Nothing
                If TemplateConnectionPort.LinkedConnectionPoint Is Nothing Then
                    If ConnectionPortIndex > 0 Then
                        'create and link a child connection point to the connection point group
                        TemplateConnectionPointBlock.InternalCopy()
                        Dim PastedObjects As List(Of VeltaNoObject) = Paste(True, True, True, Nothing)
                        If PastedObjects IsNot Nothing AndAlso PastedObjects.Count > 0 Then
                            LinkedConnectionPointBlock = TryCast(PastedObjects(0), VeltaNoConnectionPointBlock)
                            'position it
                            LinkedConnectionPointBlock.StoredPosition = New Point(UsedXPosition + ParentWorkBlock.ChannelAutoCreationSpacing * Environment(True).GridStep, LinkedConnectionPointBlock.StoredPosition.Y)
                            UsedXPosition = LinkedConnectionPointBlock.StoredPosition.X
                        End If
                    Else
                        LinkedConnectionPointBlock = TemplateConnectionPointBlock
                    End If
                Else
                    'do nothing
                End If
                If LinkedConnectionPointBlock Is Nothing Then Continue For
                'Link the Linked connection point block with the connection point group
                LinkedConnectionPointBlock.Position.LinkWith(ConnectionPointGroup, "GroupedIn", Nothing, True)
                'rename the new connection point block so that it points to the new connection port
                LinkedConnectionPointBlock.ChildConnectionPoint.SyncDefaultLabelWithConnectionPortID(TemplateConnectionPort)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Used when no child connection point block exists. Only the first connection point's label is
    ''' synced with the first template port, and nothing happens if either list is empty.
    ''' </summary>
    Private Sub SyncFirstConnectionPointOnly(ByVal TemplateChannel As VeltaNoConnectionPortGroup)
        If AllSubConnectionPoints.Count > 0 AndAlso TemplateChannel.GroupedConnectionPorts.Count > 0 Then
            Dim ConnectionPoint As VeltaNoConnectionPoint = DirectCast(AllSubConnectionPoints.List(0), VeltaNoConnectionPoint)
            Dim ConnectionPort As VeltaNoConnectionPort = DirectCast(TemplateChannel.GroupedConnectionPorts.List(0), VeltaNoConnectionPort)
            ConnectionPoint.SyncDefaultLabelWithConnectionPortID(ConnectionPort)
        End If
    End Sub

    Protected Overrides Function AdjustDisplayedAreaAccordingToConnectionPoints(ByVal SourceDisplayedArea As System.Drawing.Rectangle) As System.Drawing.Rectangle
        'the blocks and truncated on purpose. To tighten the logic, their displayed area may only be that of the symbol
        Return SourceDisplayedArea
    End Function

    ''' <summary>
    ''' Keeps the match found first from the end whose class is the very TypeClass object of the
    ''' template (reference comparison). Every other group is deleted, including any later exact
    ''' match. If none matched, a new group of the template's Type is created under this block.
    ''' </summary>
    Private Function SetConnectionPointGroup(ByVal TemplateChannel As VeltaNoConnectionPortGroup) As VeltaNoConnectionPointGroup

        'set the new connection point group, which deletes the old one if its class is different
        Dim ConnectionPointGroup As VeltaNoConnectionPointGroup = Nothing
        ' Walking from the last index down means a deletion never shifts an index that is still to
        ' be visited.
        For ConnectionPointGroupIndex As Integer = (ConnectionPointGroups.Count - 1) To 0 Step -1
            Dim CandidateConnectionPointGroup As VeltaNoConnectionPointGroup = DirectCast(ConnectionPointGroups.List(ConnectionPointGroupIndex), VeltaNoConnectionPointGroup)
            If ConnectionPointGroup Is Nothing AndAlso CandidateConnectionPointGroup.Class Is TemplateChannel.TypeClass Then
                ConnectionPointGroup = CandidateConnectionPointGroup
            Else
                'remove this connection point group
                CandidateConnectionPointGroup.DeleteFromBlockGenerationProcess()
            End If
        Next
        If ConnectionPointGroup Is Nothing Then
            ConnectionPointGroup = VeltaNoWorkObject.CreateNewWorkObject(Me, TemplateChannel.Type, Nothing, False)
        End If
        Return ConnectionPointGroup
    End Function

    ''' <summary>
    ''' Repeats the group search without the caches and keeps looking past "PLC IO" groups whose
    ''' represented group is missing or not a VeltaNoPLCIO, so it can find a channel in a later
    ''' group. The local variable hides the RepresentedChannel property inside this method.
    ''' </summary>
    Public Overrides Sub Explore(Optional ByVal PropertyName As String = "")
        'if I represent a channel, explore the channel
        Dim RepresentedChannel As VeltaNoPLCIO = Nothing
        For Each ConnectionPointGroup As VeltaNoConnectionPointGroup In ConnectionPointGroups.List
            If ConnectionPointGroup.Class.IsSubClassOf("PLC IO", True) Then
                If ConnectionPointGroup.RepresentedConnectionPortGroup IsNot Nothing Then
                    RepresentedChannel = TryCast(ConnectionPointGroup.RepresentedConnectionPortGroup, VeltaNoPLCIO)
                    If RepresentedChannel IsNot Nothing Then Exit For
                End If
            End If
        Next
        ' Without a channel, the base exploration gets the requested property. With one, the
        ' channel is explored with an empty property name.
        If RepresentedChannel Is Nothing Then
            MyBase.Explore(PropertyName)
        Else
            RepresentedChannel.Explore("")
        End If
    End Sub

    ''' <summary>
    ''' Only "GETREPRESENTEDCHANNEL" is answered here, by filling the passed QueryResult with zero
    ''' or one channel. Every other query goes to the base, and the result it returns replaces the
    ''' one passed in.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim ResultList As New List(Of VeltaNoObject)
        Select Case BaseQuery
            Case "GETREPRESENTEDCHANNEL"
                QueryResult.ResultList = GetRepresentedChannel()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select ' BaseQuery
        Return QueryResult
    End Function

    ''' <summary>
    ''' Returns an empty list rather than Nothing when no channel is represented.
    ''' </summary>
    Private Function GetRepresentedChannel() As List(Of VeltaNoObject)
        GetRepresentedChannel = New List(Of VeltaNoObject)
        If RepresentedChannel IsNot Nothing Then GetRepresentedChannel.Add(RepresentedChannel)
    End Function


    Public Overrides Sub JustGotPasted(ByVal PastedObjects As List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
        MyBase.JustGotPasted(PastedObjects, Instanciated, FromCut)
        ' Pastes that are instanciated, or that land outside a sheet, skip both the linking and
        ' the self-delete.
        If ParentSheet(True) IsNot Nothing AndAlso Instanciated = False Then
            'link with the selected IO
            LinkWithWorkObject(Nothing, True, False, False)
            'if there's no IO make this objecty disapear
            If RepresentedWorkObject Is Nothing Then
                DeleteObject(True, False, True, False)
            End If
        End If
    End Sub

End Class
