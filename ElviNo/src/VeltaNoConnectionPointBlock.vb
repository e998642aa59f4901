Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Represents a connection point within a work object's schematics.
''' </summary>
''' <remarks>Will contain (most of the time) only a connection point </remarks>
Public Class VeltaNoConnectionPointBlock
    Inherits VeltaNoGraphicalBlock
    Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier


    ''' <summary>
    ''' Creates a new blank automatic connection point block.
    ''' </summary>
    ''' <param name="BlankCreationFlag">Specify to create a blank automatic connection point block</param>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        Call MyBase.New(BlankCreationFlag)
    End Sub


    ''' <summary>
    ''' Creates a new connection point block object for the given work object.
    ''' </summary>
    ''' <param name="Parent"></param>
    ''' <param name="SubObjects">The graphical description of this connection point block</param>
    Public Sub New(ByVal Parent As VeltaNoObject, _
                   ByVal SubObjects As List(Of VeltaNoGraphicalObject), _
                   ByVal ContextGraphicalElement As VeltaNoGraphicalElement, _
                   Optional ByVal GraphicalBlockClassName As String = "Connection point block", _
                   Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False, _
                   Optional ByVal ReferencePoint As Point = Nothing)

        ' The base constructor is always told it is being called from a derived class, so it never
        ' raises the child-added event. This class raises the event itself once its own setup is
        ' done.
        Call MyBase.New(Parent, SubObjects, ContextGraphicalElement, GraphicalBlockClassName, IsSystem, [ReadOnly], True, ReferencePoint)

        ' Derived classes pass True here and raise the event after their own setup, so it fires
        ' exactly once per new block.
        If FromDerivedClass = False Then
            Call Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    ''' <summary>
    ''' Retreives and connection points associated 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Will probably always corresponds to this connection point's position</remarks>
    Public ReadOnly Property ConnectionPoints() As VeltaNoDictionary Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier.ConnectionPoints
        Get
            ' The list is built lazily from the direct children that are connection points. It is
            ' only cleared in ResetCashedValues, so after children change the cache must be reset
            ' or the old list is returned.
            If _CashedConnectionPoints Is Nothing Then
                _CashedConnectionPoints = New VeltaNoDictionary
                For Each CurrentObject As VeltaNoObject In Children.List
                    Dim CurrentConnectionPoint As VeltaNoConnectionPoint
                    CurrentConnectionPoint = TryCast(CurrentObject, VeltaNoConnectionPoint)
                    If CurrentConnectionPoint IsNot Nothing Then
                        _CashedConnectionPoints.Add(CurrentConnectionPoint)
                    End If
                Next
            End If
            Return _CashedConnectionPoints
        End Get
    End Property


    'Implemented Interface methods
    Public Overrides ReadOnly Property AllSubConnectionPoints() As VeltaNoDictionary Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier.AllSubConnectionPoints
        Get
            ' Only direct child connection points are returned; nested objects are not searched.
            Return ConnectionPoints
        End Get
    End Property

    Public ReadOnly Property ParentConnectionPointCarrier() As VeltaNoInterfaces.IVeltaNoConnectionPointCarrier Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier.ParentConnectionPointCarrier
        Get
            ' TryCast yields Nothing when there is no parent or the parent is not a connection
            ' point carrier.
            Return TryCast(Parent(False), VeltaNoInterfaces.IVeltaNoConnectionPointCarrier)
        End Get
    End Property

    Public ReadOnly Property ParentGraphicalIO() As VeltaNoGraphicalIO
        Get
            Return TryCast(Parent(False), VeltaNoGraphicalIO)
        End Get
    End Property

    Public ReadOnly Property ChildConnectionPoint() As VeltaNoConnectionPoint
        Get
            ' Nothing whenever Position is not a connection point, for example before the first
            ' SetPosition call has created one.
            Return TryCast(Position, VeltaNoConnectionPoint)
        End Get
    End Property

    Public Overrides ReadOnly Property CanScale() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ParentWorkBlock() As VeltaNoWorkBlock
        Get
            Return TryCast(Parent(False), VeltaNoWorkBlock)
        End Get
    End Property


    ''' <summary>
    ''' Indicates wether this connection point block is a lone connection point block.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' A lone connection point block is a connection point block that isn't a direct child of a Work-block object's schematics (i.e. lone connection point blocks ARE represented blocks). On the other hand, a blocks of pieces of schematics describing a work object that has children CAN contain any number of connection point blocks and are not represented blocks.
    ''' </remarks>
    Public ReadOnly Property IsLoneConnectionPointBlock() As Boolean
        Get
            ' A block with no parent at all also counts as lone, since ParentWorkBlock is then
            ' Nothing.
            If ParentWorkBlock Is Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Gets the parent work object, if connected 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property RepresentedWorkObject() As VeltaNoWorkObject
        Get
            ' Each link in the chain from point to port to top-most component may be missing. The
            ' first gap returns Nothing instead of throwing.
            If ChildConnectionPoint Is Nothing Then
                Return Nothing
            End If
            If ChildConnectionPoint.RepresentedConnectionPort Is Nothing Then
                Return Nothing
            End If
            If ChildConnectionPoint.RepresentedConnectionPort.TopMostComponent Is Nothing Then
                Return Nothing
            Else
                Return ChildConnectionPoint.RepresentedConnectionPort.TopMostComponent
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sets the new position of this block object
    ''' </summary>
    ''' <param name="NewPosition"></param>
    ''' <remarks></remarks>
    Public Overrides Sub SetPosition(ByVal NewPosition As Point, _
                            Optional ByVal MustRefresh As Boolean = True)

        ' On the first call there are no construction points, so a new connection point is created
        ' at NewPosition and becomes this block's position. Later calls move that existing point.
        If ConstructionPoints.Count = 0 Then
            Dim NewConnectionPoint As New VeltaNoConnectionPoint(Me, NewPosition.X, NewPosition.Y, True, False, Not (MustRefresh))
        Else
            Position.RelativeX(1, False) = NewPosition.X
            Position.RelativeY(1, False) = NewPosition.Y
        End If
    End Sub


    ''' <summary>
    ''' Draws this block without drawing the connection point positions.
    ''' </summary>
    ''' <param name="Context"></param>
    ''' <param name="GraphicalDisplayGraphics"></param>
    ''' <param name="ZoomRatio"></param>
    ''' <param name="ShowGrid"></param>
    ''' <param name="BackColor"></param>
    ''' <param name="DrawingAreaOffSet"></param>
    ''' <param name="ConsiderScale"></param>
    ''' <param name="ForThumbnail"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, _
                              ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, _
                              ByVal ZoomRatio As Single, _
                              ByVal ShowGrid As Boolean, _
                              ByVal BackColor As System.Drawing.Color, _
                              Optional ByVal DrawingAreaOffSet As Drawing.Point = Nothing, _
                              Optional ByVal ConsiderScale As Boolean = True, _
                              Optional ByVal ForThumbnail As Boolean = False, _
                              Optional ByVal ShowEmptyAttributeNames As Boolean = False, _
                              Optional ByVal SourceScale As Single = 1, _
                              Optional ByVal SourcePosition As Drawing.Point = Nothing, _
                              Optional ByVal MarginOffSet As Drawing.Point = Nothing)

        ' A hidden block draws nothing, its connection point included.
        If Displayed = False Then
            Exit Sub
        End If

        ' Non-printable blocks are skipped only while drawing for print; on screen they still
        ' draw.
        If Me.Printable = False Then
            If VeltaNoGlobalStuff.DrawForPrint = True Then
                Exit Sub
            End If
        End If

        Call MyBase.Draw(Context, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, ForThumbnail, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)

        ' The connection point is drawn after the block so it sits on top. It gets a copied
        ' context, leaving the caller's context unchanged, and is never drawn as a thumbnail.
        ' Blocks in a library show no connection point.
        If IsInLibrary = False Then
            Dim TmpContext As VeltaNoDictionary
            TmpContext = New VeltaNoDictionary(Context)
            TmpContext.Add(Position)
            Call Position.Draw(TmpContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, False, ShowEmptyAttributeNames, SourceScale, SourcePosition, MarginOffSet)
        End If

    End Sub


    ''' <summary>
    ''' Resets the cashed values for this object
    ''' </summary>
    ''' <param name="ResetChildrenCash">Set to True to reset the cash of all the children belonging to this object</param>
    ''' <returns>Returns false if the object has already been reset and cashed values should not be reset twice</returns>
    ''' <remarks></remarks>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, _
                    Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean

        ' A False from the base means this object was already reset during this pass. Returning
        ' early stops the same object being reset twice through shared references.
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then
            'The object has already been cashed and should not be cashed twice, so return
            Return False
        End If

        ' Forces ConnectionPoints to rebuild from the current children on next access.
        _CashedConnectionPoints = Nothing

        Return True
    End Function


    ''' <summary>
    ''' Detects wether the provided mousePosition is over this graphical Element.
    ''' </summary>
    ''' <param name="Context">contains all object's parents for this graphical element </param>
    ''' <param name="AbsoluteMousePosition"></param>
    ''' <param name="GraphicalDisplayGraphics"></param>
    ''' <param name="ZoomRatio"></param>
    ''' <param name="SelectedObjects"></param>
    ''' <param name="ConsiderScale"></param>
    ''' <param name="SurfaceTest"></param>
    ''' <returns></returns>
    Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, _
                            ByVal AbsoluteMousePosition As Point, _
                            ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, _
                            ByVal ZoomRatio As Single, _
                            ByVal SelectedObjects As VeltaNoSelectedUIItemList, _
                            Optional ByVal ConsiderScale As Boolean = True, _
                            Optional ByVal SurfaceTest As Boolean = False, _
                            Optional ByVal SourceScale As Single = 1, _
                            Optional ByVal ShowEmptyAttributeNames As Boolean = False, _
                            Optional ByVal SourcePosition As Drawing.Point = Nothing, _
                            Optional ByVal MarginOffSet As Drawing.Point = Nothing) As VeltaNoGraphicalElement

        Dim HitResult As VeltaNoGraphicalElement


        ' Connection points are tested before the block, so a click on a point returns the point,
        ' not the block. Each point gets its own context copy. Only a hit replaces the caller's
        ' ByRef Context, with a copy ending in that point.
        If SurfaceTest = False Then
            'Very important safe piece of code used to mask the hit test of the connection point! Without this, the mask will not properly execute on connection points.
            For Each item As VeltaNoConnectionPoint In ConnectionPoints.List
                Dim ContextForHitTest As VeltaNoDictionary = New VeltaNoDictionary(Context)
                ContextForHitTest.Add(item)
                'Tests the connection point rather than this block
                HitResult = item.HitTest(ContextForHitTest, AbsoluteMousePosition, _
                                             GraphicalDisplayGraphics, ZoomRatio, _
                                             SelectedObjects, ConsiderScale, _
                                             SurfaceTest, 1, ShowEmptyAttributeNames, Nothing, MarginOffSet)
                If HitResult IsNot Nothing Then
                    'A connection point is hit so return that!
                    Context = ContextForHitTest
                    Return HitResult
                End If
            Next
        End If

        'Normal hit test
        HitResult = MyBase.HitTest(Context, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, SurfaceTest, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)

        If HitResult Is Me Then 'only if the mymouse is on the actual cross-reference block and not on a subcomponent do we conduct the following
            'This is the mask used to hide the connection point and the parent graphical IO from being erased
            '1) if there are more than one cross-refrence block attached to a connection point carrier - the test will fail and the actual connection point or IO will be returned
            '2) if there is only one cross-refrence block attached to a connection point carrier - the test will succeed and the connection point carrier (GraphicalIO) will be returned to the caller as the HitTest - this masks the children cross-reference block
            If ParentGraphicalIO IsNot Nothing AndAlso Not ParentGraphicalIO.IsRootObject AndAlso ParentGraphicalIO.ChildrenConnectionPointCarrier.Count = 1 Then
                ' Context is ByRef, so removing this block leaves the caller's context ending at
                ' the graphical IO, matching the returned object.
                Context.Remove(Me)
                Return ParentGraphicalIO
            End If
        End If

        Return HitResult
    End Function


    ''' <summary>
    ''' Explores this work object
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Explore(Optional ByVal PropertyName As String = "")
        ' Explore is delegated in this order: the parent graphical IO, then the represented
        ' connection port, then the base behaviour.
        If ParentGraphicalIO IsNot Nothing Then
            Call ParentGraphicalIO.Explore("")
        Else
            If ChildConnectionPoint IsNot Nothing AndAlso ChildConnectionPoint.RepresentedConnectionPort IsNot Nothing Then
                Call ChildConnectionPoint.RepresentedConnectionPort.Explore("")
            Else
                Call MyBase.Explore(PropertyName)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Adds a connection point to this object's schematics.
    ''' </summary>
    ''' <param name="ScaledMousePosition"></param>
    ''' <remarks></remarks>
    Public Sub AddConnectionPoint(ByVal ScaledMousePosition As Point) Implements VeltaNoInterfaces.IVeltaNoConnectionPointCarrier.AddConnectionPoint

    End Sub


    Public Overrides Sub SelectionAreaHitTestForChildren(ByVal GraphicalContext As VeltaNoDictionary, ByVal SelectionArea As System.Drawing.Rectangle, ByVal ShowEmptyAttributeNames As Boolean, ByRef AlreadySelectedGraphicalContexts As VeltaNoDictionaryList)
        Dim NewGraphicalContext As VeltaNoDictionary

        ' Base selection runs first. Each connection point then tests only its text, with a
        ' context extended by this block, not by the point.
        Call MyBase.SelectionAreaHitTestForChildren(GraphicalContext, SelectionArea, ShowEmptyAttributeNames, AlreadySelectedGraphicalContexts)

        For Each ConnectionPoint As VeltaNoConnectionPoint In ConnectionPoints.List
            NewGraphicalContext = New VeltaNoDictionary(GraphicalContext)
            NewGraphicalContext.Add(Me)
            ConnectionPoint.SelectionAreaHitTestForChildrenText(NewGraphicalContext, SelectionArea, ShowEmptyAttributeNames, AlreadySelectedGraphicalContexts)
        Next
    End Sub


    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult

        Select Case BaseQuery
            ' BaseQuery is compared to the upper-cased name, so callers must pass it upper-cased,
            ' as GETCONNECTIONPOINT.
            Case "GetConnectionPoint".ToUpper
                QueryResult.ResultList = GetConnectionPoint()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select

        Return QueryResult

    End Function


    ''' <summary>
    ''' Always returns a list, never Nothing: empty when there is no position, otherwise holding
    ''' just the position object.
    ''' </summary>
    Private Function GetConnectionPoint() As List(Of VeltaNoObject)
        Dim Result As New List(Of VeltaNoObject)

        If Position IsNot Nothing Then
            Result.Add(Position)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Called whenever this object gets inserted.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub JustGotInserted()
        Dim ConnectionPort As VeltaNoConnectionPort = Nothing
        Dim ExplorerResultList As List(Of VeltaNoObject)

        If Session.ActiveUI Is Nothing Then
            'A new object can only be inserted if there is an active UI
            Exit Sub
        End If

        ' Without a connection point there is nothing to link a port to.
        If ChildConnectionPoint Is Nothing Then
            Exit Sub
        End If

        ' The explorer is shown repeatedly until the user picks a connection port not yet linked
        ' to a point. A cancel or empty selection deletes the just-inserted block instead. Only
        ' the first selected item is considered.
        Do
            Dim Components As VeltaNoExplorerQuery = Nothing
            If RootObject.ExplorerQueries(Nothing).ContainsKey("Components") Then
                Components = RootObject.ExplorerQueries(Nothing)("Components")
            End If

            ExplorerResultList = Session.ActiveUI.ShowExplorer(RootObject, VeltaNoInterfaces.VeltaNoViewSetups.Window, VeltaNoInterfaces.TreeViewSetups.ExplorerMode, _
                                                            "", Components, True)
            If ExplorerResultList Is Nothing OrElse ExplorerResultList.Count = 0 Then
                Call DeleteObject(True, False, True)
                Exit Sub
            End If

            ConnectionPort = TryCast(ExplorerResultList(0), VeltaNoConnectionPort)

            If ConnectionPort Is Nothing Then
                'A connection port object must be selected
                Call Session.ShowMessage("You must select a connection port object.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                ' A connection port may be represented by only one connection point on the
                ' schematics.
                If ConnectionPort.LinkedConnectionPoint IsNot Nothing Then
                    Call Session.ShowMessage("The selected connection port is already represented on the schematics.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    Exit Do
                End If
            End If
        Loop

        ' The loop exits only with a non-null, unlinked port, so ConnectionPort is set here.
        Call ChildConnectionPoint.LinkWith(ConnectionPort, "Represents")

        'Resets cashed connecting connections path
        If ConnectionPort.TopMostComponent IsNot Nothing Then
            Call ConnectionPort.TopMostComponent.ResetCashedValues(False)
        End If

    End Sub


    ''' <summary>
    ''' Adds at most one point, the child connection point. It appends to the given list and returns
    ''' it, creating a new list when none is passed.
    ''' </summary>
    Public Overrides Function ListAllConnectionPoints(Optional ByVal CurrentList As List(Of VeltaNoConnectionPoint) = Nothing) As List(Of VeltaNoConnectionPoint)

        If CurrentList Is Nothing Then
            CurrentList = New List(Of VeltaNoConnectionPoint)
        End If

        If ChildConnectionPoint IsNot Nothing Then
            CurrentList.Add(ChildConnectionPoint)
        End If

        Return CurrentList

    End Function


    Public Overrides Sub Copy(Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False)
        Call MyBase.Copy(ClearCopiedObjectList, ForceCTRLPressed)

        ' A block without a represented port copies only itself. Otherwise the port is copied too
        ' and registered as a secondary clipboard object.
        If ChildConnectionPoint IsNot Nothing AndAlso ChildConnectionPoint.RepresentedConnectionPort IsNot Nothing Then
            Call ChildConnectionPoint.RepresentedConnectionPort.Copy(False, True)
            Call Session.ClipBoard.SecondaryObjects.Add(ChildConnectionPoint.RepresentedConnectionPort)
        End If
    End Sub

    ''' <summary>
    ''' Moves this connection point block and all the children connection point children.
    ''' </summary>
    ''' <param name="Context"></param>
    ''' <param name="InputRelativeDelta">Delta array specfying the delta movement of this object and all its children in Ux and Uy</param>
    ''' <param name="ZoomRatio"></param>
    ''' <param name="SnapStatus">Specifies the snapping status</param>
    ''' <param name="MovedObjects">The dictionary containing all the objects that are being moved as part of a move of a parent object (i.e an object that has been moved as a sub-object will exist in this array). Set to Nothing when calling for the first time. If the Objects dictionary is not nothing move will add its relative delta to its stored position so the reset for this object has to be carried out after a call to the move method.</param>
    ''' <param name="ParentMove">Set to True if the move is being carried out as part of a recursive loop. when calling from the 'user interface' level, never use True or more than one move will be registered as the parnet object will move and its children will move through the parent object's move recursive loop</param>
    ''' <param name="MustRaiserefresh">Set to True for the whole object chain to be refreshed</param>
    ''' <remarks></remarks>
    Public Overrides Sub Move(ByVal Context As VeltaNoDictionary, _
                              ByVal InputRelativeDelta As Point, _
                              ByVal ZoomRatio As Single, _
                              ByVal SnapStatus As VeltaNoGraphicalElement.GridSnapStatuses, _
                              Optional ByVal MovedObjects As VeltaNoDictionary = Nothing, _
                              Optional ByVal ParentMove As Boolean = False, _
                              Optional ByVal MustRaiserefresh As Boolean = True)

        ' Connections attached to the points are stretched by the same delta before the block
        ' moves. This is skipped while a copy is in progress or right after a thumbnail insert.
        If CopyInProcess = False Then
            If TopLevelParentGraphicalObject.MoveAfterThumbnailInsert = False Then
                For Each SubConnectionPoint As VeltaNoConnectionPoint In AllSubConnectionPoints.List

                    'Move all _connected connections_ according to the movement of the connection point

                    For Each ConnectedConnectionAndConnectionPoint As KeyValuePair(Of VeltaNoConnectionPoint, VeltaNoConnection) In SubConnectionPoint.GetConnectedConnections(True)
                        Dim Connection As VeltaNoConnection
                        Dim ConnectionPoint As VeltaNoConnectionPoint

                        Connection = ConnectedConnectionAndConnectionPoint.Value
                        ConnectionPoint = ConnectedConnectionAndConnectionPoint.Key

                        'Each time this connection is moved, it get's resized and all connections' objects internal position is modified and jst deserves a code refresh as far as the grid drag allignment is concerned

                        Call Connection.StretchIfRequired(Context, MovedObjects, ConnectionPoint, InputRelativeDelta)
                    Next
                Next
            End If
        End If

        Call MyBase.Move(Context, InputRelativeDelta, ZoomRatio, SnapStatus, MovedObjects, ParentMove, MustRaiserefresh)

        'To break the recursive loop
        If Session.ActiveUI.UserActionInProcess = False Then
            Call TopLevelParentGraphicalObject.UpdateConnections()
        End If
    End Sub

    ''' <summary>
    ''' Deletes a connection point block and makes a call to delete the represented work object if lone connection point (no schematics attached).
    ''' </summary>
    ''' <param name="ConfirmationMessage">Ignored for connection point blocks</param>
    ''' <param name="OverrideSystemObject">Ignored for connection point blocks</param>
    ''' <param name="RaiseRefresh"></param>
    ''' <remarks></remarks>
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional ByVal DeleteFromCutOperation As Boolean = False)

        ' Read before the base delete, so the steps below work on the work object represented
        ' before deletion, not on a value re-read from the deleted block.
        Dim ChildWorkObject As VeltaNoWorkObject = RepresentedWorkObject

        Call MyBase.DeleteObject(RaiseRefresh, ConfirmationMessage, OverrideSystemObject, DeleteFromCutOperation)

        If ChildWorkObject IsNot Nothing Then
            'Resets cashed connecting connections path
            Call ChildWorkObject.ResetCashedValues(False)
        End If


        If IsLoneConnectionPointBlock = True Then
            'This connection point block is not a child of a work object's schematics thus it represents a work object that has no schematics attached. A work object that has no schematics attached HAS to have one connection point for that object to be visible.

            If VeltaNoWorkBlock.DeleteForReplace = False Then
                'The work object must be deleted
                If ChildWorkObject IsNot Nothing Then
                    ' The work object is removed only when no other graphical representation
                    ' remains, and without asking for confirmation. During a replace it is kept.
                    If ChildWorkObject.IsRepresentedGraphically = False Then
                        Call ChildWorkObject.DeleteObject(RaiseRefresh, False)
                    End If
                End If
            End If

        End If
    End Sub


End Class
