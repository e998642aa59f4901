' Renders a list header and the objects its query returns, with one list-item block per listed
' object, each stacked after the previous one in the header's expand direction. Draw and
' GetExportedObjects share one walk: ensure a query result exists, reset the running offsets,
' choose a block for each object through ListItemCorrespondencies, hand it the current offset,
' then advance the offsets with UpdateOffSets. Headers joined by relational links form a group,
' and each header in the group shows its own slice of the shared query result, ordered by sheet
' and position. The reset methods clear the query result, pens and listing caches, which are
' rebuilt lazily on the next draw.
Imports RalraRia
Imports System.Drawing.Drawing2D
Partial Public Class VeltaNoListHeader
    ''' <summary>
    ''' Draws the header's own graphics, then each listed object's block. Drawing an item also grows
    ''' the cached displayed area until the last item has been reached once, so the first full draw
    ''' after a cache reset is what sizes the header.
    ''' </summary>
    Public Overrides Sub Draw(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal ShowGrid As Boolean, ByVal BackColor As System.Drawing.Color, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal ForThumbnail As Boolean = False, Optional ByVal ShowEmptyAttributeNames As Boolean = False, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        Dim CurrentGraphicalElement As VeltaNoGraphicalElement = Context.List(0)
		' A hidden header draws neither its own graphics nor any listed items.
		If Not Displayed Then
			Exit Sub
		End If
        ' Without a parent layout block, only the children that are not list items are drawn here;
        ' list-item children appear only through the listed objects below.
        If ParentLayoutBlock Is Nothing Then
            'then we just actually draw the header and don't list anything No list without layout is supported (yet)
            For Each CurrentChild As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
                Dim CurrentListItemBlock As VeltaNoListItem = TryCast(CurrentChild, VeltaNoListItem)
                If CurrentListItemBlock Is Nothing Then
                    ' Each child gets a new context built from the current one with the child
                    ' added, which GetContextAngle, GetContextScale and GetContextPosition later
                    ' walk.
                    Dim ChildContext As New VeltaNoDictionary(Context)
                    ChildContext.Add(CurrentChild, "")
                    CurrentChild.Draw(ChildContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, DrawingAreaOffSet, ConsiderScale, False, ShowEmptyAttributeNames, 1, Nothing, MarginOffSet)


                End If
            Next
        End If
        'first we check if we have query results
        If QueryResult Is Nothing Then
            ' A missing result is rebuilt on demand. If SetQuery still yields none, for example
            ' with no represented work object or no query, no items are drawn.
            SetQuery()
            If QueryResult Is Nothing Then
                Exit Sub
            End If
        End If
        ' Offsets restart at the header origin on every draw. UpdateOffSets advances them after
        ' each item, so each item is placed after the summed sizes of the items before it.
        CurrentOffSet = Nothing
        CurrentUnscaledOffSet = 0 'this is needed in order to justify the deformation resulting of a scale on the offset of the child
        ' The accumulated context angle is turned into a cosine and sine once per draw, and
        ' UpdateOffSets uses them to step along the rotated expand axis. At 90 degrees, cos is
        ' about 0 and sin is 1, so a downward step moves along X instead of Y.
        Dim ContextAngle As Integer = GetContextAngle(Context, False, False)
        Dim RadianAngle As Double = ContextAngle * (Math.PI / 180.0)
        Dim CosAngle As Double = Math.Cos(RadianAngle)
        Dim SinAngle As Double = Math.Sin(RadianAngle)
        Dim ContextScale As Single = GetContextScale(Context, False)
        'then we loop thru each item off
        For Each CurrentListedObject As VeltaNoObject In SpecificListedObjects.List

            'first we check if we have a custom one for the current object class
            Dim CurrentListItemBlock As VeltaNoListItem
            ' An object found in the correspondence map uses its chosen block. Any other listed
            ' object falls back to the default ListItemBlock and clears the cache flag, so the
            ' next read of ListItemCorrespondencies rebuilds the map from the current query
            ' result.
            If ListItemCorrespondencies.ContainsKey(CurrentListedObject) Then
                CurrentListItemBlock = ListItemCorrespondencies(CurrentListedObject)
            Else
                CurrentListItemBlock = ListItemBlock
                _ListItemCorrespondenciesCashed = False


            End If

            Dim RelativeOffset As New Point
            Dim AbsoluteDrawnOffSet As New Point


            ' The item position is the running offset plus SourcePosition, in model units,
            ' converted to screen units by ZoomRatio. Example: offset (0,-40), no source position
            ' and zoom 1.5 give (0,-60), which is then added to DrawingAreaOffSet.
            RelativeOffset.Offset(CurrentOffSet)
            RelativeOffset.Offset(SourcePosition)

            AbsoluteDrawnOffSet.X = CType(RelativeOffset.X * ZoomRatio, Integer)
            AbsoluteDrawnOffSet.Y = CType(RelativeOffset.Y * ZoomRatio, Integer)
            Dim NewDrawingAreaOffSet As Point = DrawingAreaOffSet
            NewDrawingAreaOffSet.Offset(AbsoluteDrawnOffSet)
            ' An object with no block is skipped and does not advance the offsets; this happens
            ' when GetListItemForObject finds neither a generic nor a matching class block.
            If CurrentListItemBlock IsNot Nothing Then
                Dim ChildContext As New VeltaNoDictionary(Context)
                ChildContext.Add(CurrentListItemBlock, "")
                ' The block draws the listed object, not itself. CurrentUnscaledOffSet carries the
                ' scale-independent distance already covered by earlier items.
                CurrentListItemBlock.Draw(CurrentListedObject, ChildContext, GraphicalDisplayGraphics, ZoomRatio, ShowGrid, BackColor, NewDrawingAreaOffSet, CurrentUnscaledOffSet, ConsiderScale, 0, 1, Nothing, MarginOffSet)
                ' Offsets are advanced after the draw and before UpdateDisplayedArea, because that
                ' method reads the advanced CurrentOffSet to place the item within the header's
                ' area.
                UpdateOffSets(CurrentListItemBlock, CosAngle, SinAngle, ContextScale)

                'update the displayed area cache
                UpdateDisplayedArea(CurrentListItemBlock)

                ' After the last listed object is processed, the inclusive area is marked
                ' complete, so later draws stop enlarging the cached displayed area until
                ' ResetCashedValues clears the mark.
                If SpecificListedObjects.List.IndexOf(CurrentListedObject) >= SpecificListedObjects.Count - 1 Then
                    InclusiveDisplayedAreaCalculated = True
                End If

            End If


        Next

    End Sub

    ''' <summary>
    ''' Exports the listed items and, when there is no parent layout block, the header's own
    ''' children that are not list items. It follows Draw's walk in the opposite order: items first,
    ''' header graphics after.
    ''' </summary>
    Public Overrides Function GetExportedObjects(ByVal GraphicalContext As VeltaNoDictionary, Optional ByVal AlreadyExportedObjects As List(Of VeltaNoExportedObject) = Nothing) As List(Of VeltaNoExportedObject)
        ' A non-printable header returns the incoming list unchanged, even when that list is
        ' Nothing.
        If Not Printable Then
            Return AlreadyExportedObjects
        End If
        'first we check if we have query results
        If QueryResult Is Nothing Then
            SetQuery()
            If QueryResult Is Nothing Then
                Return AlreadyExportedObjects
            End If
        End If
        ' Offsets and rotation are prepared as in Draw, but here the unscaled offset starts at 1.
        CurrentOffSet = Nothing
        CurrentUnscaledOffSet = 1 'this is needed in order to justify the deformation resulting of a scale on the offset of the child
        Dim ContextScale As Single = GetContextScale(GraphicalContext, False)
        Dim ContextAngle As Integer = GetContextAngle(GraphicalContext, False, False)
        Dim RadianAngle As Double = ContextAngle * (Math.PI / 180.0)
        Dim CosAngle As Double = Math.Cos(RadianAngle)
        Dim SinAngle As Double = Math.Sin(RadianAngle)
        'then we loop thru each item off
        For Each CurrentListedObject As VeltaNoObject In SpecificListedObjects.List

            'first we check if we have a custom one for the current object class
            Dim CurrentListItemBlock As VeltaNoListItem
            If ListItemCorrespondencies.ContainsKey(CurrentListedObject) Then
                CurrentListItemBlock = ListItemCorrespondencies(CurrentListedObject)
            Else
                CurrentListItemBlock = ListItemBlock
                _ListItemCorrespondenciesCashed = False
            End If


            ' Each item block exports its listed object at the current running offset, and the
            ' offsets then advance exactly as in Draw. The displayed-area cache is not touched
            ' during export.
            If CurrentListItemBlock IsNot Nothing Then
                Dim ChildGraphicalContext As New VeltaNoDictionary(GraphicalContext)
                ChildGraphicalContext.Add(CurrentListItemBlock, "")
                CurrentListItemBlock.GetExportedObjects(ChildGraphicalContext, CurrentListedObject, CurrentOffSet, AlreadyExportedObjects)
                UpdateOffSets(CurrentListItemBlock, CosAngle, SinAngle, ContextScale)

            End If


        Next


        If ParentLayoutBlock Is Nothing Then

            'then we just actually draw the header and don't list anything No list without layout is supported (yet)
            For Each CurrentChild As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
                Dim CurrentListItemBlock As VeltaNoListItem = TryCast(CurrentChild, VeltaNoListItem)
                If CurrentListItemBlock Is Nothing Then

                    Dim ChildContext As New VeltaNoDictionary(GraphicalContext)
                    ChildContext.Add(CurrentChild, "")
                    ' Each child returns the accumulated list, which is passed on to the next
                    ' child and finally returned.
                    AlreadyExportedObjects = CurrentChild.GetExportedObjects(ChildContext, AlreadyExportedObjects)

                End If
            Next
        End If


        Return AlreadyExportedObjects
    End Function

    ''' <summary>
    ''' Outlines the header's cached displayed area for selection. The rectangle is scaled, rotated
    ''' and translated by the context, shifted by the margin offset, then stroked twice: a solid
    ''' line in the inverted back color, then a dashed line in the back color on top, so the outline
    ''' alternates between the two colors.
    ''' </summary>
    Public Overrides Sub DrawSelected(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, ByVal ForActiveView As Boolean, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1.0!, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)
        Dim CurrentGraphicalElement As VeltaNoGraphicalElement = Context.List(0)

        Dim DrawingPath As New GraphicsPath
        DrawingPath.AddRectangle(DisplayedArea)
        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias
		'find the absolute position 


        Dim ContextAngle As Integer = GetContextAngle(Context, False, False)

        Dim AbsolutePosition As Point = GetContextPosition(Context, False, 0)

        Dim ContextScale As Single

        GetScaleFactors(Context, ZoomRatio, ContextScale, ConsiderScale)
        ' The drawing-area offset arrives in zoomed pixels, and dividing by ZoomRatio returns it
        ' to model units for GetScaledAndTranslatedPath. Example: (30,60) at zoom 1.5 becomes
        ' (20,40).
        Dim UnzoomedOffSetX As Integer = CType(DrawingAreaOffSet.X / ZoomRatio, Integer)
        Dim UnzoomedOffSetY As Integer = CType(DrawingAreaOffSet.Y / ZoomRatio, Integer)

        Dim UnZoomedDrawingArea As New Point(UnzoomedOffSetX, UnzoomedOffSetY)
        GraphicalDisplayGraphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim OffSettedPath As GraphicsPath = GetScaledAndTranslatedPath(DrawingPath, ContextScale, ZoomRatio, ContextAngle, AbsolutePosition, UnZoomedDrawingArea)
        ' The margin offset is applied using the zoom multiplied by the first context element's
        ' scale.
        OffSettedPath = GetPathOffSetted(OffSettedPath, ZoomRatio * CurrentGraphicalElement.Scale(1), MarginOffSet)
        GraphicalDisplayGraphics.DrawPath(SelectedLinePen(BackColor), OffSettedPath)
        GraphicalDisplayGraphics.DrawPath(SelectedDottedLinePen(BackColor), OffSettedPath)
        ' The transformed path is disposed once both strokes are done.
        OffSettedPath.Dispose()
    End Sub

    ''' <summary>
    ''' Drops every cache derived from properties, the query and the listing, so the next draw
    ''' reruns the query, recomputes the group split and rebuilds the displayed area. When the base
    ''' reset returns False, this method returns False without touching anything.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then
            Return False
        End If
        _CashedQueryPropertyDefinition = Nothing
        _CashedDirectionPropertyDefinition = Nothing
        If Not _QueryResult Is Nothing Then
            ' The old result is removed before the reference is released, as SetQuery and the
            ' Requeried handler also do.
            _QueryResult.Remove()
            _QueryResult = Nothing
        End If

        _CashedUseListItemFromWorkObjectPropertyDefinition = Nothing

        _CashedSelectedLineColor = Nothing

        ' Pens hold GDI+ resources, so they are disposed before the reference is cleared; the
        ' getters recreate them from the next back color.
        If _CashedSelectedLinePen IsNot Nothing Then
            _CashedSelectedLinePen.Dispose()
            _CashedSelectedLinePen = Nothing
        End If

        If _CashedSelectedDottedLinePen IsNot Nothing Then
            _CashedSelectedDottedLinePen.Dispose()
            _CashedSelectedDottedLinePen = Nothing
        End If

        _CashedListItemBlocks = Nothing
        'the following line very important in order to deal properly with the query results and empty spaces needing to be added
        _ListItemCorrespondenciesCashed = False
        'reset the specific list objects for the same reason 
        _SpecificListedObjects = Nothing

        ' Clearing this flag lets the next Draw enlarge the cached displayed area again.
        InclusiveDisplayedAreaCalculated = False
        ' The mark set by a linked header ends with this reset.
        RefreshFromLinkedHeader = False
        Return True
    End Function
    ''' <summary>
    ''' take this opportunity to reset the other list headers in the same group
    ''' </summary>

    Public Sub ResetLinkedHeaders()
        ' A header whose reset was started by a linked header skips this, so the reset does not
        ' bounce back through the group.
        If RefreshFromLinkedHeader Then
            Exit Sub
        End If
        ' The group is collected fresh by walking relational links instead of being read from the
        ' sorted ListHeaderGroup cache. Each other header is marked before its reset, so a
        ' ResetLinkedHeaders call on it during that reset returns at once; ResetCashedValues
        ' clears the mark at its end.
        For Each CurrentListHeader As VeltaNoListHeader In GetListHeaderGroup(Nothing).List
            If CurrentListHeader Is Me Then
                Continue For
            End If
            CurrentListHeader.RefreshFromLinkedHeader = True
            CurrentListHeader.ResetCashedValues(False)
        Next
    End Sub
    ''' <summary>
    ''' Only the visual caches are cleared here. The query result and listing stay, but the
    ''' correspondence map is flagged for rebuild.
    ''' </summary>
    Public Overrides Function ResetGraphicalCashes(Optional ByVal SkipParentReset As Boolean = False, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetGraphicalCashes(SkipParentReset, AlreadyResetObjects) Then
            Return False
        End If
        _CashedSelectedLineColor = Nothing

        If _CashedSelectedLinePen IsNot Nothing Then
            _CashedSelectedLinePen.Dispose()
            _CashedSelectedLinePen = Nothing
        End If

        If _CashedSelectedDottedLinePen IsNot Nothing Then
            _CashedSelectedDottedLinePen.Dispose()
            _CashedSelectedDottedLinePen = Nothing
        End If

        _ListItemCorrespondenciesCashed = False 'because the output is a scale
        Return True
    End Function

    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        ' Select Case True compares the changed definition by reference with each cached one. A
        ' changed Query definition reruns the query at once; a changed Direction definition only
        ' makes the next read of Direction reload its value.
        Select Case True
            Case ReferencePropertyDefinition Is _CashedQueryPropertyDefinition
                _CashedQueryPropertyDefinition = Nothing
                SetQuery()
            Case ReferencePropertyDefinition Is _CashedDirectionPropertyDefinition
                _CashedDirectionPropertyDefinition = Nothing
        End Select
    End Sub
    Public Overrides Sub AddObjectToChildrenCashes(ByVal AddedObject As VeltaNoObject)

        MyBase.AddObjectToChildrenCashes(AddedObject)
        ' If the list-item cache has not been built yet there is nothing to update, because
        ' ListItemBlocks includes the new child when it is first built.
        If _CashedListItemBlocks Is Nothing Then
            Exit Sub
        End If
        Dim AddedListItem As VeltaNoListItem = TryCast(AddedObject, VeltaNoListItem)
        If AddedListItem IsNot Nothing Then
            ' The ID check keeps the same block from being added twice.
            If Not _CashedListItemBlocks.ContainsKey(AddedListItem.ID) Then
                _CashedListItemBlocks.Add(AddedListItem, "")
            End If

        End If

    End Sub
    Public Overrides Sub RemoveObjectFromChildrenCashes(ByVal RemovedObject As VeltaNoObject)
        MyBase.RemoveObjectFromChildrenCashes(RemovedObject)
        ' Mirrors AddObjectToChildrenCashes: an unbuilt cache is left alone, and only list items
        ' already in the cache are removed.
        If _CashedListItemBlocks Is Nothing Then
            Exit Sub
        End If
        Dim RemovedListItem As VeltaNoListItem = TryCast(RemovedObject, VeltaNoListItem)
        If RemovedListItem IsNot Nothing Then
            If _CashedListItemBlocks.ContainsKey(RemovedListItem.ID) Then
                _CashedListItemBlocks.Remove(RemovedListItem)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Replaces the query result. The old result is removed; then, if there is both a represented
    ''' work object and a Query, a blank result owned by this header is filled by the work object's
    ''' ExecuteQuery. Because _QueryResult is declared WithEvents, the Requeried handler follows
    ''' whichever object was assigned last. Without a represented work object the result stays
    ''' Nothing, so Draw and GetExportedObjects list nothing.
    ''' </summary>
    Private Sub SetQuery()
        If Not QueryResult Is Nothing Then
            QueryResult.Remove()
            _QueryResult = Nothing
        End If
        If RepresentedWorkObject Is Nothing Then
            Exit Sub
        End If
        If Not Query Is Nothing Then
            _QueryResult = VeltaNoQueryResult.GetBlankQueryResult()
            _QueryResult.Owner = Me
            _QueryResult = RepresentedWorkObject.ExecuteQuery(Query, _QueryResult)
        End If

    End Sub

    ''' <summary>
    ''' After a paste, a header with no represented work object tries to find one through
    ''' SourceObjectQuery. Headers with no root work object, headers in a library, and headers
    ''' inside a graphical grouping are left as pasted.
    ''' </summary>
    Public Overrides Sub JustGotPasted(ByVal PastedObjects As System.Collections.Generic.List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
        If RootWorkObject Is Nothing Then
            Exit Sub
        End If
        If IsInLibrary Then
            Exit Sub
        End If
        If ParentGraphicalGrouping IsNot Nothing Then
            Exit Sub
        End If
        If RepresentedWorkObject Is Nothing Then
            If SourceObjectQuery <> "" Then
                Dim LinkedObjectQueryResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult()
                LinkedObjectQueryResult = RootWorkObject.ExecuteQuery(SourceObjectQuery, LinkedObjectQueryResult)
                Dim LinkedWorkObject As VeltaNoWorkObject = Nothing
                ' Exactly one match is linked directly. Zero or several matches open the explorer
                ' on the equivalent explorer query for the user to pick from, and picking nothing
                ' deletes the pasted header without confirmation. If no explorer query can be
                ' built, the header stays unlinked.
                Select Case LinkedObjectQueryResult.ResultList.Count = 1
                    Case True
                        LinkedWorkObject = TryCast(LinkedObjectQueryResult.ResultList(0), VeltaNoWorkObject)
                    Case Else
                        Dim ExplorerQuery As VeltaNoExplorerQuery = RootWorkObject.GetExplorerQueryFromQueryString(SourceObjectQuery)
                        If ExplorerQuery IsNot Nothing Then
                            Dim QueryResultingObjects As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(RootWorkObject, , , , ExplorerQuery)
                            If QueryResultingObjects IsNot Nothing AndAlso QueryResultingObjects.Count > 0 Then
                                LinkedWorkObject = TryCast(QueryResultingObjects(0), VeltaNoWorkObject)
                            Else
                                DeleteObject(True, True, False, False)
                            End If
                        End If
                End Select
                ' The temporary lookup result is removed in every case before any linking.
                LinkedObjectQueryResult.Remove()
                If LinkedWorkObject IsNot Nothing Then
                    ' Linking gives the header a represented work object, which SetQuery needs
                    ' before it can run the list query.
                    LinkWithWorkObject(LinkedWorkObject, True, False, False)
                    SetQuery()
                End If

            End If

        End If

    End Sub


    ''' <summary>
    ''' Advances the running offset by one item's size along the expand direction. Up and Down move
    ''' by the item's height along the axis rotated by the context angle; Left and Right move by its
    ''' width along X, without rotation. Example at angle 0 (cos 1, sin 0): Down with height 20
    ''' turns (0,0) into (0,-20), and Left with width 50 turns it into (50,0).
    ''' </summary>
    Private Sub UpdateOffSets(ByVal CurrentListItemBlock As VeltaNoListItem, ByVal CosAngle As Double, ByVal SinAngle As Double, ByVal ContextScale As Single)
        Dim TempPoint As Point = CurrentOffSet
        Select Case Direction
            Case VeltaNoGraphicalBlock.ExpandDirections.Down
                TempPoint.Offset(New Point(CType((SinAngle * CurrentListItemBlock.DisplayedArea.Height), Integer), CType((CosAngle * -CurrentListItemBlock.DisplayedArea.Height), Integer)))
            Case VeltaNoGraphicalBlock.ExpandDirections.Up
                TempPoint.Offset(New Point(CType((SinAngle * -CurrentListItemBlock.DisplayedArea.Height), Integer), CType((CosAngle * CurrentListItemBlock.DisplayedArea.Height), Integer)))
            Case VeltaNoGraphicalBlock.ExpandDirections.Right
                TempPoint.Offset(New Point(-CurrentListItemBlock.DisplayedArea.Width, 0))
            Case VeltaNoGraphicalBlock.ExpandDirections.Left
                TempPoint.Offset(New Point(CurrentListItemBlock.DisplayedArea.Width, 0))
        End Select
        CurrentOffSet = TempPoint
        ' Whatever the direction, the unscaled offset grows by the item height divided by the
        ' context scale. Example: height 30 at scale 1.5 adds 20.
        CurrentUnscaledOffSet = CurrentUnscaledOffSet + CType((CurrentListItemBlock.DisplayedArea.Height / ContextScale), Integer)
    End Sub

    ''' <summary>
    ''' Computes the header's own area as the union of the bounds of its children, excluding text
    ''' objects and list items. Each child's path is taken at its stored position with scale 1, zoom
    ''' 1 and no rotation. With no such child, all bounds stay 0 and the result is an empty
    ''' rectangle at the origin.
    ''' </summary>
    Protected Overrides Function GetDisplayedArea(ByVal RootGraphicalElement As VeltaNoGraphicalElement) As Rectangle
        ' first we extract the actual displayed area of all non Text and not ListItems children
        Dim minX, maxX, minY, maxY As Integer
        Dim ValuesSet As Boolean = False
        For Each CurrentGraphicalObject As VeltaNoGraphicalObject In ChildrenGraphicalObjects.List
            Dim CurrentTextObject As VeltaNoTextObject = TryCast(CurrentGraphicalObject, VeltaNoTextObject)
            Dim CurrentListItemBlock As VeltaNoListItem = TryCast(CurrentGraphicalObject, VeltaNoListItem)
            If CurrentTextObject Is Nothing And CurrentListItemBlock Is Nothing Then
                Dim TransformationPosition As Point = CurrentGraphicalObject.StoredPosition
                Dim TempPath As Drawing2D.GraphicsPath = CurrentGraphicalObject.GetScaledAndTranslatedPath(CurrentGraphicalObject.ObjectPath(Me).Clone(), 1, 1, 0, TransformationPosition, Nothing)
                Dim TempRectangle As RectangleF = TempPath.GetBounds()
                TempPath.Dispose()
                Dim TempPoint1 As Point = New Point(TempRectangle.X, TempRectangle.Y)
                Dim TempPoint2 As Point = New Point(TempRectangle.Right, TempRectangle.Bottom)

                ' The first counted child seeds all four bounds through ValuesSet, and later
                ' children only widen them. Example: bounds (0,0)-(40,10) followed by
                ' (-5,2)-(30,25) give X -5, Y 0, width 45 and height 25.
                If minX > TempPoint1.X Or Not ValuesSet Then minX = TempPoint1.X
                If maxX < TempPoint2.X Or Not ValuesSet Then maxX = TempPoint2.X
                If minY > TempPoint1.Y Or Not ValuesSet Then minY = TempPoint1.Y
                If maxY < TempPoint2.Y Or Not ValuesSet Then maxY = TempPoint2.Y
                ValuesSet = True
            End If
        Next
        Return New Rectangle With {.X = minX, .Y = minY, .Width = maxX - minX, .Height = maxY - minY}


    End Function

    ''' <summary>
    ''' Grows the cached displayed area to include the item just drawn, until the last item marks
    ''' the area complete.
    ''' </summary>
    Private Sub UpdateDisplayedArea(ByVal CurrentListedItem As VeltaNoListItem)
        If InclusiveDisplayedAreaCalculated Then
            Exit Sub
        End If
        'we set the size of the current listed item. We consider that the expansion occurs either only on the vertical, either only on horizontal
        If _CashedDisplayedArea.IsEmpty Then
            ' The first time the cached area is empty, it starts from the header's own graphics.
            _CashedDisplayedArea = GetDisplayedArea()
        End If
        Dim CurrentListedItemExplodedArea As Rectangle = CurrentListedItem.OffSettedDisplayedArea(CurrentOffSet)

        Select Case True

            ' Inside a layout, the height becomes the straight-line length of the running offset
            ' plus the item height, which holds at any rotation. Example: offset (0,-40) and item
            ' height 20 give 60. A wider item widens the area evenly on both sides: width 50 and
            ' item width 70 move X left by 10 and set the width to 70.
            Case ParentLayoutBlock IsNot Nothing
                _CashedDisplayedArea.Height = CType(Math.Sqrt(Math.Pow(CurrentOffSet.X, 2) + Math.Pow(CurrentOffSet.Y, 2)), Integer) + CurrentListedItem.DisplayedArea.Height
                _CashedDisplayedArea.Y = CurrentListedItemExplodedArea.Y
                If _CashedDisplayedArea.Width < CurrentListedItem.DisplayedArea.Width Then
                    _CashedDisplayedArea.X -= CType((CurrentListedItem.DisplayedArea.Width - _CashedDisplayedArea.Width) / 2, Integer)
                    _CashedDisplayedArea.Width = CurrentListedItem.DisplayedArea.Width
                End If

            Case Else
                ' Outside a layout, the area extends upward by the item's offset-area height
                ' divided by the header scale. Example: an item area height of 30 at scale 2 moves
                ' Y up by 15 and adds 15 to Height.
                Dim CurrentListedItemUnzoomedHeight As Integer = CType(CurrentListedItemExplodedArea.Height / Scale(1), Integer)
                _CashedDisplayedArea.Y -= CurrentListedItemUnzoomedHeight
                _CashedDisplayedArea.Height += CurrentListedItemUnzoomedHeight
        End Select

    End Sub

    'we must make sure that the behavior is not polymorphed (we replace the inherited one with this one)
    Public Overrides Sub DeleteObject(Optional ByVal RaiseRefresh As Boolean = True, Optional ByVal ConfirmationMessage As Boolean = True, Optional ByVal OverrideSystemObject As Boolean = False, Optional DeleteFromCutOperation As Boolean = False)
        'nothing to do on the specifics because we have no resources to release
        RemoveFromListHeaderGroup()
        ' The group links are rewired before the block itself is deleted; DeleteBlockOnly receives
        ' RaiseRefresh and True.
        DeleteBlockOnly(RaiseRefresh, True)

    End Sub

    ''' <summary>
    ''' Keeps split headers connected when this one is removed. Groups of two or fewer headers are
    ''' left as they are. When this header has several SplitWith neighbours, the first is linked to
    ''' each of the others, so they stay linked without this header. Example: neighbours A, B and C
    ''' give the links A-B and A-C.
    ''' </summary>
    Private Sub RemoveFromListHeaderGroup()
        If ListHeaderGroup.Count <= 2 Then
            Exit Sub 'we do this only if we are at least 3 list header in the group
        End If
        Dim SplittedHeaders As VeltaNoDictionary = LinkedObjects(VeltaNoRelationalLink.LinkDirections.NONE, "SplitWith")
        If SplittedHeaders.Count = 1 Then
            Exit Sub
        End If
        Dim ParentHeader As VeltaNoListHeader = TryCast(SplittedHeaders.List(0), VeltaNoListHeader)
        For I As Integer = 1 To SplittedHeaders.Count - 1
            Dim CurrentChild As VeltaNoListHeader = SplittedHeaders.List(I)
            ParentHeader.LinkWith(CurrentChild, "SplitWith", Nothing, True)
        Next


    End Sub


#Region "Abstract"
    ''' <summary>
    ''' Chooses one object's block from the UseListItemFromWorkObject setting. When the setting is
    ''' off, or the object is not a work object, or the work object has no block, the header's
    ''' ListItemBlock is used. When it is on, the work object's own block is returned and
    ''' InitialPosition is shifted by this header's stored position.
    ''' </summary>
    Protected Overridable Function GetListItemBlock(ByVal ObjectToList As VeltaNoObject, ByRef InitialPosition As Point) As VeltaNoListItem
        Const EnableObjects As Boolean = True
        Const DisabledObjects As Boolean = False
        Select Case UseListItemFromWorkObject
            Case DisabledObjects
                Return ListItemBlock
            Case EnableObjects
                Dim RepresentedWorkObject As VeltaNoWorkObject = TryCast(ObjectToList, VeltaNoWorkObject)
                If RepresentedWorkObject Is Nothing Then
                    Return ListItemBlock
                End If
                Dim CurrentListItemBlock As VeltaNoListItem = RepresentedWorkObject.ListItemBlock
                If CurrentListItemBlock Is Nothing Then
                    Return ListItemBlock
                End If
                InitialPosition.Offset(StoredPosition)
                Return CurrentListItemBlock
        End Select
        Return ListItemBlock
    End Function
    ''' <summary>
    ''' Picks the block for one query result. A work object's own block wins when
    ''' UseListItemFromWorkObject is set. Otherwise the fallback is a child list item with no listed
    ''' class (the last one if there are several). That fallback is replaced by the class-specific
    ''' block whose class the object subclasses at the highest hierarchy level above 0; on equal
    ''' levels the first one found is kept. Example: matches at levels 1 and 3 select the level-3
    ''' block. Returns Nothing when neither kind is found.
    ''' </summary>
    Protected Overridable Function GetListItemForObject(ByVal CurrentObject As VeltaNoObject) As VeltaNoListItem
        Dim TargettedListItemBlock As VeltaNoListItem = Nothing
        Dim RepresentedWorkObject As VeltaNoWorkObject = TryCast(CurrentObject, VeltaNoWorkObject)
        If UseListItemFromWorkObject AndAlso RepresentedWorkObject IsNot Nothing Then
            If RepresentedWorkObject.ListItemBlock IsNot Nothing Then
                Return RepresentedWorkObject.ListItemBlock
            End If
        End If
        'first we look for the blank item block in the list header containing object
        For Each CurrentListItemBlock As VeltaNoListItem In ListItemBlocks.List
            Select Case CurrentListItemBlock.ListedObjectClass Is Nothing
                Case True
                    TargettedListItemBlock = CurrentListItemBlock
            End Select
        Next

        'then we look for the actual class (the higher in the hierarchy the better)
        If RepresentedWorkObject IsNot Nothing Then
            Dim ProgressHierarchyLevel As Integer = 0
            For Each CurrentListItemBlock As VeltaNoListItem In ListItemBlocks.List
                Select Case CurrentListItemBlock.ListedObjectClass Is Nothing
                    Case False
                        If RepresentedWorkObject.Class.IsSubClassOf(CurrentListItemBlock.ListedObjectClass.Name, True) Then
                            If ProgressHierarchyLevel < CurrentListItemBlock.ListedObjectClass.HierarchyLevel Then
                                TargettedListItemBlock = CurrentListItemBlock
                                ProgressHierarchyLevel = CurrentListItemBlock.ListedObjectClass.HierarchyLevel


                            End If

                        End If
                End Select

            Next
        End If
        Return TargettedListItemBlock

    End Function

#End Region

    ''' <summary>
    ''' Empty override: nothing is done after creation with the given work field class name.
    ''' </summary>
    Protected Overrides Sub SetWorkFieldClassAfterCreation(ByVal WorkFieldClassName As String)

    End Sub

    ''' <summary>
    ''' Empty override: a list header draws no highlight.
    ''' </summary>
    Public Overrides Sub DrawHighlighted(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As System.Drawing.Graphics, ByVal ZoomRatio As Single, ByVal BackColor As System.Drawing.Color, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal DrawingAreaOffSet As System.Drawing.Point = Nothing, Optional ByVal BrushForHighlight As System.Drawing.SolidBrush = Nothing, Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1, Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)

    End Sub
    ''' <summary>
    ''' Link changes can alter which headers form the group, so the cached sorted group and the
    ''' correspondence map are dropped.
    ''' </summary>
    Public Overrides Function ResetCachedLinksAndObjects(Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCachedLinksAndObjects(AlreadyResetObjects) Then
            Return False
        End If
        _ListItemCorrespondenciesCashed = False
        _ListHeaderGroup = Nothing 'the relation between list headers may change
        Return True
    End Function

    Public Overrides Function HitTest(ByRef Context As VeltaNoDictionary, ByVal AbsoluteMousePosition As Point, ByVal GraphicalDisplayGraphics As Graphics, ByVal ZoomRatio As Single, ByVal SelectedObjects As VeltaNoSelectedUIItemList, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SurfaceTest As Boolean = False, Optional ByVal SourceScale As Single = 1.0, Optional ShowEmptyAttributeNames As Boolean = False, Optional SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing) As VeltaNoGraphicalElement
        ' Surface testing is always turned off for a list header, whatever the caller passes.
        Return MyBase.HitTest(Context, AbsoluteMousePosition, GraphicalDisplayGraphics, ZoomRatio, SelectedObjects, ConsiderScale, False, SourceScale, ShowEmptyAttributeNames, SourcePosition, MarginOffSet)
    End Function


    Public Overrides Sub Copy(Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False)


        ' Copies this header through the session clipboard, passing False as the second clipboard
        ' argument.
        Session.ClipBoard.Copy(Me, False, ClearCopiedObjectList, ForceCTRLPressed)
    End Sub
    ''' <summary>
    ''' As we define by default a query, and each list header needs to be linked 
    ''' with each other header (in an infinite loop) in order to sort
    ''' correct query result and avoid listing the same objects (and omitting others)
    ''' 
    ''' </summary>
    Public Function GetListHeaderGroup(Optional ByVal ListedListHeaders As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        ' Depth-first walk over all relational links of any kind, collecting each reachable list
        ' header once. The shared dictionary serves as both the visited set and the result, and
        ' the ID check stops cycles, so headers linked in a ring are each visited a single time.
        ' The result is in discovery order; ListHeaderGroup sorts it.
        If ListedListHeaders Is Nothing Then
            'the base case of the recursion
            ListedListHeaders = New VeltaNoDictionary
        End If
        ListedListHeaders.Add(Me, "")

        For Each CurrentRelationalLink As VeltaNoRelationalLink In _RelationalLinks.List
            Dim LinkedObject As VeltaNoListHeader = TryCast(CurrentRelationalLink.GetLinkedObject(Me), VeltaNoListHeader)
            If LinkedObject IsNot Nothing Then
                If Not ListedListHeaders.ContainsKey(LinkedObject.ID) Then
                    ListedListHeaders = LinkedObject.GetListHeaderGroup(ListedListHeaders)

                End If
            End If
        Next
        Return ListedListHeaders
    End Function

    ''' <summary>
    ''' Orders a header group first by the index of each header's sheet among its parent work
    ''' object's children, then by the header's position index, with keys compared as strings.
    ''' Headers without a sheet, parent work object, represented work object or position are left
    ''' out. On the same sheet, a second header with the same position index is left out too.
    ''' </summary>
    Private Function SortListHeaderGroup(ByVal SourceListHeaderGroup As VeltaNoDictionary) As VeltaNoDictionary
        'the first portion of the code is a sort algorithm
        Dim ResultDictionary As New VeltaNoDictionary
        Dim SortedList As New SortedList(Of Integer, SortedList(Of String, VeltaNoListHeader))
        For Each CurrentListHeader As VeltaNoListHeader In SourceListHeaderGroup.List
            If Not CurrentListHeader.ParentSheet(True) Is Nothing Then
                If CurrentListHeader.ParentSheet(True).ParentWorkObject IsNot Nothing Then

                    Dim SheetIndex As Integer = CurrentListHeader.ParentSheet(True).ParentWorkObject.Children.List.IndexOf(CurrentListHeader.ParentSheet(True))
                    Dim CurrentSortedList As SortedList(Of String, VeltaNoListHeader)

                    If SortedList.ContainsKey(SheetIndex) Then
                        CurrentSortedList = SortedList.Item(SheetIndex)
                    Else
                        CurrentSortedList = New SortedList(Of String, VeltaNoListHeader)
                        SortedList.Add(SheetIndex, CurrentSortedList)
                    End If

                    If CurrentListHeader.RepresentedWorkObject IsNot Nothing AndAlso CurrentListHeader.Position IsNot Nothing Then
                        If Not CurrentSortedList.ContainsKey(CurrentListHeader.Position.Index(CurrentListHeader.TopLevelParentGraphicalElement)) Then
                            CurrentSortedList.Add(CurrentListHeader.Position.Index(CurrentListHeader.TopLevelParentGraphicalElement), CurrentListHeader)

                        End If
                    End If

                End If
            End If

        Next
        For Each CurrentSortedListItem As KeyValuePair(Of Integer, SortedList(Of String, VeltaNoListHeader)) In SortedList
            Dim CurrentSortedList As SortedList(Of String, VeltaNoListHeader) = CurrentSortedListItem.Value
            For Each CurrentListHeaderItem As KeyValuePair(Of String, VeltaNoListHeader) In CurrentSortedList
                Dim CurrentListHeader As VeltaNoListHeader = CurrentListHeaderItem.Value
                ResultDictionary.Add(CurrentListHeader, "")
            Next
        Next
        Return ResultDictionary
    End Function
    'this act like a copy (recursive). An option is triggered to mark the copy as an split of the original
    Public Sub Split(ByVal ParentGraphicalObject As VeltaNoGraphicalObject, ByVal ReferencePosition As Point)
        ' Creates a split copy of this header: copy it to the clipboard, paste it into
        ' ParentGraphicalObject, then clear the clipboard again. The first pasted object, if it is
        ' a valid list header, gets the same represented work object, the given position and a
        ' SplitWith link back to this header. All caches, children included, are then reset so the
        ' query result is spread over the enlarged group.
        Session.ClipBoard.Clear()
        Copy(False, False)
        Dim SplitObjects As List(Of VeltaNoObject) = ParentGraphicalObject.Paste(True, False, True, Nothing)
        Session.ClipBoard.Clear()
        If SplitObjects Is Nothing OrElse SplitObjects.Count = 0 Then

            Exit Sub
        End If
        Dim SplitHeader As VeltaNoListHeader = TryCast(SplitObjects(0), VeltaNoListHeader)
        If SplitHeader Is Nothing OrElse Not SplitHeader.IsValid(False, False) Then
            Exit Sub
        End If
        SplitHeader.RepresentedWorkObject = RepresentedWorkObject
        SplitHeader.StoredPosition = ReferencePosition
        LinkWith(SplitHeader, "SplitWith", Nothing, True)
        ResetCashedValues(True)

    End Sub
    ''' <summary>
    ''' This function is for future enhancement  and NOT currently used
    ''' </summary>
    Public Function GetLinkedHeaderGroup(Optional ByVal LinkedHeadersSoFar As VeltaNoDictionary = Nothing) As VeltaNoDictionary

        ' Same recursive collection as GetListHeaderGroup, but it follows only SplitWith links.
        If LinkedHeadersSoFar Is Nothing Then
            LinkedHeadersSoFar = New VeltaNoDictionary
        End If
        LinkedHeadersSoFar.Add(Me, "")
        For Each CurrentLinkedObject As VeltaNoListHeader In GetLinkedObjects(VeltaNoRelationalLink.LinkDirections.NONE, "SplitWith")
            If LinkedHeadersSoFar.ContainsKey(CurrentLinkedObject.ID) Then
                Continue For
            End If
            LinkedHeadersSoFar = CurrentLinkedObject.GetLinkedHeaderGroup(LinkedHeadersSoFar)
        Next
        Return LinkedHeadersSoFar
    End Function

    ''' <summary>
    ''' Before the header moves, the cached values of each query-result work object's own list-item
    ''' block are reset, children included, so they are recomputed after the move.
    ''' </summary>
    Public Overrides Sub Move(ByVal Context As VeltaNoDictionary, ByVal InputRelativeDelta As System.Drawing.Point, ByVal ZoomRatio As Single, ByVal SnapStatus As VeltaNoGraphicalElement.GridSnapStatuses, Optional ByVal MovedObjects As VeltaNoDictionary = Nothing, Optional ByVal ParentMove As Boolean = False, Optional ByVal MustRaiserefresh As Boolean = True)
        'reset cashed values of all query result list item
        If QueryResult IsNot Nothing Then
            For Each CurrentResult As VeltaNoObject In QueryResult.ResultList
                Dim WorkObjectResult As VeltaNoWorkObject = TryCast(CurrentResult, VeltaNoWorkObject)
                If WorkObjectResult IsNot Nothing AndAlso WorkObjectResult.ListItemBlock IsNot Nothing Then
                    WorkObjectResult.ListItemBlock.ResetCashedValues(True)
                End If
            Next
        End If
        MyBase.Move(Context, InputRelativeDelta, ZoomRatio, SnapStatus, MovedObjects, ParentMove, MustRaiserefresh)

    End Sub


    ''' <summary>
    ''' When the query result reports a requery, the old object is removed and the new one takes its
    ''' place; because the field is WithEvents, later Requeried events come from the new object.
    ''' Caches are then reset with their children, and a value change is raised with no holder.
    ''' </summary>
    Private Sub _CurrentQueryResult_Requeried(ByVal NewQueryResult As VeltaNoQueryResult) Handles _QueryResult.Requeried

        If _QueryResult IsNot Nothing Then
            _QueryResult.Remove()

        End If
        _QueryResult = NewQueryResult

        ResetCashedValues(True)
		RaiseEvent_ObjectValueChanged(Nothing)
	End Sub

	''' <summary>
	''' A change to the value named Query, matched after trimming and ignoring case, reruns the
	''' query before the base event is raised. A Nothing holder skips the check.
	''' </summary>
	Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
		If ValueHolder IsNot Nothing Then
			Select Case ValueHolder.Name.Trim().ToUpper()
				Case "QUERY"
					SetQuery()
			End Select
		End If

		MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)

	End Sub

End Class
